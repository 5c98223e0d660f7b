using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Shapes;
using System.Xml.Linq;

namespace cyrevan.UIAStudio.UIFlow
{
    /// <summary>
    /// The surface of a flow diagram: FlowItems placed by Canvas.Left/Top and the Connections
    /// between them. It sizes itself to its content and keeps the selection.
    /// </summary>
    public class UIFlowCanvas : Canvas
    {
        private readonly SelectionService selectionService = new SelectionService();
        private Point? rubberbandSelectionStartPoint = null;

        public UIFlowCanvas()
        {
            // A background makes the empty area take the mouse.
            Background = Brushes.Transparent;
        }

        internal SelectionService SelectionService
        {
            get { return selectionService; }
        }

        /// <summary>
        /// Applies the item's template at once, so its connectors can be found before it is
        /// loaded, and gives its connector decorator the template its content asks for, if any.
        /// </summary>
        public void SetConnectorDecoratorTemplate(FlowItem item)
        {
            item.ApplyTemplate();
            Control decorator = item.Template.FindName("PART_ConnectorDecorator", item) as Control;
            UIElement content = item.Content as UIElement;
            if (decorator != null && content != null)
            {
                ControlTemplate template = FlowItem.GetConnectorDecoratorTemplate(content);
                if (template != null)
                {
                    decorator.Template = template;
                }
            }
        }

        /// <summary>
        /// Shows the diagram of a .uif file, in place of what the canvas held. The file is plain
        /// XML: a root element holding FlowItem elements, with the attributes ID, ParentID,
        /// IsGroup, Title, TypeTag, FileReference, RefMatchMethod, RefStartLine, RefEndLine,
        /// NormalAnimation, RunningAnimation, DoneAnimation, Left, Top, Width, Height and Shape (the
        /// key of a shape style: Start, Process, Decision, LoopLimit or Terminator), then
        /// Connection elements with Source and Sink (item IDs), SourceConnector and SinkConnector
        /// (Left, Top, Right or Bottom), SourceArrowSymbol and SinkArrowSymbol, and Label.
        /// </summary>
        public void Load(string uifFile)
        {
            XElement root = XElement.Load(uifFile);
            Children.Clear();
            SelectionService.ClearSelection();

            Dictionary<Guid, FlowItem> items = new Dictionary<Guid, FlowItem>();
            foreach (XElement x in root.Elements("FlowItem"))
            {
                FlowItem item = new FlowItem(Guid.Parse(Attribute(x, "ID", Guid.NewGuid().ToString())), Attribute(x, "Title", ""));
                item.ParentID = Guid.Parse(Attribute(x, "ParentID", Guid.Empty.ToString()));
                item.IsGroup = bool.Parse(Attribute(x, "IsGroup", "false"));
                item.TypeTag = Attribute(x, "TypeTag", "");
                item.FileReference = Attribute(x, "FileReference", "");
                item.RefMatchMethod = int.Parse(Attribute(x, "RefMatchMethod", "0"), CultureInfo.InvariantCulture);
                item.RefStartLine = Attribute(x, "RefStartLine", "");
                item.RefEndLine = Attribute(x, "RefEndLine", "");
                item.NormalAnimation = Attribute(x, "NormalAnimation", "");
                item.RunningAnimation = Attribute(x, "RunningAnimation", "");
                item.DoneAnimation = Attribute(x, "DoneAnimation", "");
                item.Width = Number(x, "Width", 100);
                item.Height = Number(x, "Height", 60);
                Canvas.SetLeft(item, Number(x, "Left", 0));
                Canvas.SetTop(item, Number(x, "Top", 0));
                Path shape = new Path();
                shape.SetValue(StyleProperty, Application.Current.Resources[Attribute(x, "Shape", "Process")]);
                item.Content = shape;
                Children.Add(item);
                SetConnectorDecoratorTemplate(item);
                items[item.ID] = item;
            }
            foreach (XElement x in root.Elements("Connection"))
            {
                Connection connection = new Connection(
                    FindConnector(items[Guid.Parse(Attribute(x, "Source", ""))], Attribute(x, "SourceConnector", "Bottom")),
                    FindConnector(items[Guid.Parse(Attribute(x, "Sink", ""))], Attribute(x, "SinkConnector", "Top")));
                connection.SourceArrowSymbol = (ArrowSymbol)Enum.Parse(typeof(ArrowSymbol), Attribute(x, "SourceArrowSymbol", "None"));
                connection.SinkArrowSymbol = (ArrowSymbol)Enum.Parse(typeof(ArrowSymbol), Attribute(x, "SinkArrowSymbol", "Arrow"));
                connection.Label = Attribute(x, "Label", "");
                Children.Add(connection);
            }
            InvalidateMeasure();
        }

        private static string Attribute(XElement x, string name, string fallback)
        {
            return (string)x.Attribute(name) ?? fallback;
        }

        private static double Number(XElement x, string name, double fallback)
        {
            return double.Parse(Attribute(x, name, fallback.ToString(CultureInfo.InvariantCulture)), CultureInfo.InvariantCulture);
        }

        private static Connector FindConnector(FlowItem item, string name)
        {
            Control decorator = (Control)item.Template.FindName("PART_ConnectorDecorator", item);
            decorator.ApplyTemplate();
            return (Connector)decorator.Template.FindName(name, decorator);
        }

        /// <summary>
        /// A plain Canvas asks for no room; this one asks for what its children cover, so a window
        /// sized to its content shows the whole diagram.
        /// </summary>
        protected override Size MeasureOverride(Size constraint)
        {
            Size size = new Size();
            foreach (UIElement element in InternalChildren)
            {
                double left = Canvas.GetLeft(element);
                double top = Canvas.GetTop(element);
                left = double.IsNaN(left) ? 0 : left;
                top = double.IsNaN(top) ? 0 : top;

                element.Measure(new Size(double.PositiveInfinity, double.PositiveInfinity));
                size.Width = Math.Max(size.Width, left + element.DesiredSize.Width);
                size.Height = Math.Max(size.Height, top + element.DesiredSize.Height);
            }
            return size;
        }

        /// <summary>
        /// A press on the empty canvas starts a rubber-band selection while the diagram may be
        /// modified. Otherwise the press is left to the window, which is dragged by it.
        /// </summary>
        protected override void OnMouseDown(MouseButtonEventArgs e)
        {
            base.OnMouseDown(e);
            if (e.Source == this && e.ChangedButton == MouseButton.Left && Children.OfType<FlowItem>().Any(item => item.Modifiable))
            {
                rubberbandSelectionStartPoint = e.GetPosition(this);
                SelectionService.ClearSelection();
                Focus();
                e.Handled = true;
            }
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            if (e.LeftButton != MouseButtonState.Pressed)
            {
                rubberbandSelectionStartPoint = null;
            }
            if (rubberbandSelectionStartPoint.HasValue)
            {
                // The adorner takes the mouse from here until the button is released.
                AdornerLayer adornerLayer = AdornerLayer.GetAdornerLayer(this);
                if (adornerLayer != null)
                {
                    adornerLayer.Add(new RubberbandAdorner(this, rubberbandSelectionStartPoint));
                }
                rubberbandSelectionStartPoint = null;
                e.Handled = true;
            }
        }
    }
}
