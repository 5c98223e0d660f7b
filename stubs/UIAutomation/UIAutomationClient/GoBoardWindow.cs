// Stands in for a Go program on the Windows desktop: a frameless Windows Forms window at a fixed place on
// the X display (no window manager runs under Xvfb), whose client area is a 19x19 board. A left click puts a
// stone on the nearest intersection if it is free (black first, then alternating); a red dot marks the last.
using System.Drawing;
using System.Threading;
using System.Windows.Forms;

namespace System.Windows.Automation
{
    internal sealed class GoBoardWindow : Form
    {
        internal const string WindowClassName = "GoBoardStandIn";
        internal const int ScreenX = 100, ScreenY = 100;   // the client area's top-left on the screen
        internal const int Lines = 19, BoardMargin = 24, Spacing = 24, StoneSize = 21;
        internal const int BoardSize = 2 * BoardMargin + (Lines - 1) * Spacing;   // 480

        private static readonly object Gate = new object();
        private static GoBoardWindow running;

        private readonly int[] stones = new int[Lines * Lines];   // row-major from the top-left: 0 none, 1 black, 2 white
        private int moves;
        private int last = -1;
        private readonly ManualResetEvent painted;   // set once the board is on the screen
        private volatile bool gone;

        internal IntPtr Hwnd { get; private set; }

        internal bool Gone { get { return gone; } }

        /// <summary>The running window; on first need (or once closed) a new one on its own STA thread.</summary>
        internal static GoBoardWindow Desktop()
        {
            lock (Gate)
            {
                if (running == null || running.gone)
                {
                    GoBoardWindow window = null;
                    var ready = new ManualResetEvent(false);
                    var thread = new Thread(() =>
                    {
                        window = new GoBoardWindow(ready);
                        Application.Run(window);
                    });
                    thread.SetApartmentState(ApartmentState.STA);
                    thread.IsBackground = true;
                    thread.Start();
                    ready.WaitOne();
                    running = window;
                }
                return running;
            }
        }

        private GoBoardWindow(ManualResetEvent painted)
        {
            this.painted = painted;
            Text = "Go board (stand-in)";
            Name = "GoBoard";
            FormBorderStyle = FormBorderStyle.None;
            StartPosition = FormStartPosition.Manual;
            Location = new Drawing.Point(ScreenX, ScreenY);
            ClientSize = new Drawing.Size(BoardSize, BoardSize);
            BackColor = Color.FromArgb(220, 179, 92);
            DoubleBuffered = true;
        }

        /// <summary>Runs f on the window's thread; ElementNotAvailableException once the window is gone.</summary>
        internal T Read<T>(Func<T> f)
        {
            try
            {
                if (!gone) return (T)Invoke(f);
            }
            catch (ObjectDisposedException) { }
            catch (InvalidOperationException) { }
            throw new ElementNotAvailableException();
        }

        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);
            Hwnd = Handle;
        }

        protected override void OnFormClosed(FormClosedEventArgs e)
        {
            gone = true;
            base.OnFormClosed(e);
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            if (e.Button != MouseButtons.Left) return;
            int col = (int)Math.Round((e.X - BoardMargin) / (double)Spacing);
            int row = (int)Math.Round((e.Y - BoardMargin) / (double)Spacing);
            if (col < 0 || col >= Lines || row < 0 || row >= Lines || stones[row * Lines + col] != 0) return;
            last = row * Lines + col;
            stones[last] = moves % 2 == 0 ? 1 : 2;
            moves++;
            Invalidate();
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            Graphics g = e.Graphics;
            Color dark = Color.FromArgb(40, 30, 20);
            int span = (Lines - 1) * Spacing;
            using (var ink = new SolidBrush(dark))
            using (var black = new SolidBrush(Color.Black))
            using (var white = new SolidBrush(Color.White))
            using (var red = new SolidBrush(Color.Red))
            using (var outline = new Pen(dark))
            {
                for (int i = 0; i < Lines; i++)
                {
                    g.FillRectangle(ink, BoardMargin + i * Spacing, BoardMargin, 1, span + 1);
                    g.FillRectangle(ink, BoardMargin, BoardMargin + i * Spacing, span + 1, 1);
                }
                foreach (int row in new[] { 3, 9, 15 })
                    foreach (int col in new[] { 3, 9, 15 })
                        g.FillEllipse(ink, Disc(col, row, 5));
                for (int p = 0; p < stones.Length; p++)
                {
                    if (stones[p] == 0) continue;
                    Rectangle disc = Disc(p % Lines, p / Lines, StoneSize);
                    g.FillEllipse(stones[p] == 1 ? black : white, disc);
                    if (stones[p] == 2) g.DrawEllipse(outline, disc.X, disc.Y, disc.Width - 1, disc.Height - 1);
                }
                if (last >= 0) g.FillEllipse(red, Disc(last % Lines, last / Lines, 5));
            }
            painted.Set();
        }

        /// <summary>The square of an odd size centred on the pixel of intersection (col, row).</summary>
        private static Rectangle Disc(int col, int row, int size)
        {
            return new Rectangle(BoardMargin + col * Spacing - size / 2, BoardMargin + row * Spacing - size / 2, size, size);
        }
    }
}
