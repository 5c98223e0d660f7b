using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;

namespace cyrevan.UIAStudio.UIFlow
{
    /// <summary>
    /// A line between two connectors on a UIFlowCanvas, drawn with right angles: it leaves and enters
    /// each connector in the direction of its side, and follows the items when they move.
    /// </summary>
    public class Connection : Control, ISelectable
    {
        public static readonly DependencyProperty IsSelectedProperty =
            DependencyProperty.Register("IsSelected", typeof(bool), typeof(Connection), new FrameworkPropertyMetadata(false));

        public static readonly DependencyProperty ModifiableProperty =
            DependencyProperty.Register("Modifiable", typeof(bool), typeof(Connection), new FrameworkPropertyMetadata(false));

        public static readonly DependencyProperty LabelProperty =
            DependencyProperty.Register("Label", typeof(string), typeof(Connection), new FrameworkPropertyMetadata(String.Empty));

        /// <summary>The line, in canvas coordinates.</summary>
        public static readonly DependencyProperty PathGeometryProperty =
            DependencyProperty.Register("PathGeometry", typeof(PathGeometry), typeof(Connection));

        /// <summary>The end symbols, in canvas coordinates.</summary>
        public static readonly DependencyProperty ArrowGeometryProperty =
            DependencyProperty.Register("ArrowGeometry", typeof(Geometry), typeof(Connection));

        public static readonly DependencyProperty LabelPositionProperty =
            DependencyProperty.Register("LabelPosition", typeof(Point), typeof(Connection));

        /// <summary>How far a line runs straight out of a connector before it turns.</summary>
        private const double Stub = 15;

        private readonly Connector source;
        private readonly Connector sink;
        private ArrowSymbol sourceArrowSymbol = ArrowSymbol.None;
        private ArrowSymbol sinkArrowSymbol = ArrowSymbol.Arrow;

        static Connection()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(Connection), new FrameworkPropertyMetadata(typeof(Connection)));
        }

        public Connection(Connector source, Connector sink)
        {
            this.source = source;
            this.sink = sink;
            source.PositionChanged += new EventHandler(Connector_PositionChanged);
            sink.PositionChanged += new EventHandler(Connector_PositionChanged);
            UpdatePathGeometry();
        }

        public bool IsSelected
        {
            get { return (bool)GetValue(IsSelectedProperty); }
            set { SetValue(IsSelectedProperty, value); }
        }

        /// <summary>While set, the line can be selected with the mouse.</summary>
        public bool Modifiable
        {
            get { return (bool)GetValue(ModifiableProperty); }
            set { SetValue(ModifiableProperty, value); }
        }

        /// <summary>Text shown next to where the line leaves its source, such as "TRUE".</summary>
        public string Label
        {
            get { return (string)GetValue(LabelProperty); }
            set { SetValue(LabelProperty, value); }
        }

        public PathGeometry PathGeometry
        {
            get { return (PathGeometry)GetValue(PathGeometryProperty); }
        }

        public ArrowSymbol SourceArrowSymbol
        {
            get { return sourceArrowSymbol; }
            set { sourceArrowSymbol = value; UpdatePathGeometry(); }
        }

        public ArrowSymbol SinkArrowSymbol
        {
            get { return sinkArrowSymbol; }
            set { sinkArrowSymbol = value; UpdatePathGeometry(); }
        }

        private void Connector_PositionChanged(object sender, EventArgs e)
        {
            UpdatePathGeometry();
        }

        private static Vector Outward(ConnectorOrientation orientation)
        {
            switch (orientation)
            {
                case ConnectorOrientation.Left: return new Vector(-1, 0);
                case ConnectorOrientation.Top: return new Vector(0, -1);
                case ConnectorOrientation.Right: return new Vector(1, 0);
                case ConnectorOrientation.Bottom: return new Vector(0, 1);
                default: return new Vector(0, 0);
            }
        }

        private static bool IsHorizontal(ConnectorOrientation orientation)
        {
            return orientation == ConnectorOrientation.Left || orientation == ConnectorOrientation.Right;
        }

        /// <summary>
        /// The corners between the two stubs: two connectors on the same side are joined around the
        /// outside (Right to Right passes right of both items), opposite sides meet half way, and a
        /// horizontal side meets a vertical one at one corner.
        /// </summary>
        private void UpdatePathGeometry()
        {
            ConnectorOrientation sourceOrientation = source.Orientation, sinkOrientation = sink.Orientation;
            Point start = source.Position, end = sink.Position;
            Point s1 = start + Outward(sourceOrientation) * Stub, e1 = end + Outward(sinkOrientation) * Stub;
            List<Point> points = new List<Point> { s1 };
            if (sourceOrientation == sinkOrientation)
            {
                if (IsHorizontal(sourceOrientation))
                {
                    double x = sourceOrientation == ConnectorOrientation.Right ? Math.Max(s1.X, e1.X) : Math.Min(s1.X, e1.X);
                    points.Add(new Point(x, s1.Y));
                    points.Add(new Point(x, e1.Y));
                }
                else
                {
                    double y = sourceOrientation == ConnectorOrientation.Bottom ? Math.Max(s1.Y, e1.Y) : Math.Min(s1.Y, e1.Y);
                    points.Add(new Point(s1.X, y));
                    points.Add(new Point(e1.X, y));
                }
            }
            else if (IsHorizontal(sourceOrientation) == IsHorizontal(sinkOrientation))
            {
                if (IsHorizontal(sourceOrientation))
                {
                    double x = (s1.X + e1.X) / 2;
                    points.Add(new Point(x, s1.Y));
                    points.Add(new Point(x, e1.Y));
                }
                else
                {
                    double y = (s1.Y + e1.Y) / 2;
                    points.Add(new Point(s1.X, y));
                    points.Add(new Point(e1.X, y));
                }
            }
            else
            {
                points.Add(IsHorizontal(sourceOrientation) ? new Point(e1.X, s1.Y) : new Point(s1.X, e1.Y));
            }
            points.Add(e1);
            points.Add(end);

            PathGeometry geometry = new PathGeometry();
            geometry.Figures.Add(new PathFigure(start, new[] { new PolyLineSegment(points, true) }, false));
            SetValue(PathGeometryProperty, geometry);

            GeometryGroup arrows = new GeometryGroup();
            arrows.Children.Add(EndSymbol(sourceArrowSymbol, start, -Outward(sourceOrientation)));
            arrows.Children.Add(EndSymbol(sinkArrowSymbol, end, -Outward(sinkOrientation)));
            SetValue(ArrowGeometryProperty, arrows);

            SetValue(LabelPositionProperty, s1 + (IsHorizontal(sourceOrientation) ? new Vector(0, -14) : new Vector(3, -12)));
            InvalidateMeasure();
        }

        /// <summary>The symbol at a line's end, its tip on the connector and pointing along into.</summary>
        private static Geometry EndSymbol(ArrowSymbol symbol, Point tip, Vector into)
        {
            if (symbol == ArrowSymbol.None || into.Length == 0) return Geometry.Empty;
            Vector across = new Vector(-into.Y, into.X) * 4;
            Point[] corners = symbol == ArrowSymbol.Arrow
                ? new[] { tip - into * 8 + across, tip - into * 8 - across }
                : new[] { tip - into * 5 + across, tip - into * 10, tip - into * 5 - across };
            PathGeometry geometry = new PathGeometry();
            geometry.Figures.Add(new PathFigure(tip, new[] { new PolyLineSegment(corners, true) }, true));
            return geometry;
        }

        /// <summary>
        /// The line is drawn in canvas coordinates from the canvas origin, so it needs the space up
        /// to its right and bottom ends; the canvas sizes itself by that.
        /// </summary>
        protected override Size MeasureOverride(Size constraint)
        {
            base.MeasureOverride(constraint);
            Rect bounds = PathGeometry.Bounds;
            return bounds.IsEmpty ? new Size() : new Size(Math.Max(0, bounds.Right + 4), Math.Max(0, bounds.Bottom + 4));
        }

        protected override void OnMouseDown(MouseButtonEventArgs e)
        {
            base.OnMouseDown(e);
            // Lines are picked only while the chart may be modified; otherwise the press goes on.
            UIFlowCanvas owner = VisualTreeHelper.GetParent(this) as UIFlowCanvas;
            if (!Modifiable || owner == null) return;
            if ((Keyboard.Modifiers & (ModifierKeys.Control | ModifierKeys.Shift)) != ModifierKeys.None)
            {
                if (IsSelected) owner.SelectionService.RemoveFromSelection(this);
                else owner.SelectionService.AddToSelection(this);
            }
            else if (!IsSelected)
            {
                owner.SelectionService.SelectItem(this);
            }
            Focus();
            e.Handled = true;
        }
    }
}
