using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace cyrevan.UIAStudio.UIFlow
{
    /// <summary>
    /// A point on one side of a FlowItem where connections end. The connector decorator's template
    /// holds one per side, named Left, Top, Right and Bottom.
    /// </summary>
    public class Connector : Control
    {
        static Connector()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(Connector), new FrameworkPropertyMetadata(typeof(Connector)));
        }

        public Connector()
        {
            LayoutUpdated += new EventHandler(Connector_LayoutUpdated);
        }

        /// <summary>The side of the item it sits on; lines leave and enter it in that direction.</summary>
        public ConnectorOrientation Orientation { get; set; }

        /// <summary>Its centre in the coordinates of the UIFlowCanvas that holds its item.</summary>
        public Point Position { get; private set; }

        /// <summary>Raised when the item is laid out somewhere else, e.g. after a drag.</summary>
        public event EventHandler PositionChanged;

        private void Connector_LayoutUpdated(object sender, EventArgs e)
        {
            DependencyObject canvas = VisualTreeHelper.GetParent(this);
            while (canvas != null && !(canvas is UIFlowCanvas))
            {
                canvas = VisualTreeHelper.GetParent(canvas);
            }
            if (canvas == null) return;

            Point position = TransformToAncestor((Visual)canvas).Transform(new Point(ActualWidth / 2, ActualHeight / 2));
            if (position != Position)
            {
                Position = position;
                if (PositionChanged != null) PositionChanged(this, EventArgs.Empty);
            }
        }
    }
}
