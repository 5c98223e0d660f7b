// Stands in for System.Windows.Automation.AutomationElement of Windows' UIAutomationClient.dll. The desktop
// (RootElement) has one child: the stand-in Go program's window (GoBoardWindow), started on first need.
using System.Diagnostics;
using System.Drawing;

namespace System.Windows.Automation
{
    public sealed class AutomationElement
    {
        private readonly GoBoardWindow _window; // null for the desktop

        private AutomationElement(GoBoardWindow window) { _window = window; }

        public static AutomationElement RootElement { get { return new AutomationElement(null); } }

        public AutomationElementInformation Current
        {
            get
            {
                Alive();
                return new AutomationElementInformation(this);
            }
        }

        public AutomationElementCollection FindAll(TreeScope scope, Condition condition)
        {
            Alive();
            var found = new System.Collections.Generic.List<AutomationElement>();
            // The condition is ignored in this stub, unlike UIAutomation, which returns only
            // elements matching it: any condition gives the one window, and only the desktop has a
            // child. A scope without the Children bit, such as Descendants or Element alone, finds
            // nothing here, where the real class searches it.
            if (_window == null && (scope & TreeScope.Children) != 0)
                found.Add(new AutomationElement(GoBoardWindow.Desktop()));
            return new AutomationElementCollection(found.ToArray());
        }

        private void Alive()
        {
            if (_window != null && _window.Gone) throw new ElementNotAvailableException();
        }

        public struct AutomationElementInformation
        {
            private readonly AutomationElement _el;

            internal AutomationElementInformation(AutomationElement el) { _el = el; }

            private GoBoardWindow Window { get { _el.Alive(); return _el._window; } }

            public string Name
            {
                get { GoBoardWindow w = Window; return w == null ? "Desktop" : w.Read(() => w.Text); }
            }

            public string ClassName { get { return Window == null ? "" : GoBoardWindow.WindowClassName; } }

            public string AutomationId
            {
                get { GoBoardWindow w = Window; return w == null ? "" : w.Read(() => w.Name); }
            }

            public int ProcessId { get { return Window == null ? 0 : Process.GetCurrentProcess().Id; } }

            public int NativeWindowHandle { get { return Window == null ? 0 : (int)Window.Hwnd.ToInt64(); } }

            /// <summary>Screen pixels: the desktop's screen, or the window's client area (the window has no frame).</summary>
            public Rect BoundingRectangle
            {
                get
                {
                    GoBoardWindow w = Window;
                    Rectangle r = w == null ? Windows.Forms.Screen.PrimaryScreen.Bounds
                                            : w.Read(() => w.RectangleToScreen(w.ClientRectangle));
                    return new Rect(r.X, r.Y, r.Width, r.Height);
                }
            }
        }
    }
}
