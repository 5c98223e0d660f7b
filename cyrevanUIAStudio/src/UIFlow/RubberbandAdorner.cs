/*
 * Draws a dashed selection rectangle over a UIFlowCanvas while the left button is dragged and
 * selects the canvas children lying fully inside it. The creator adds it to the canvas's adorner
 * layer with the drag start point. Each mouse move then updates the end point, recomputes the
 * selection and redraws, and mouse up releases capture and removes the adorner from the layer.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;

namespace cyrevan.UIAStudio.UIFlow
{
    public class RubberbandAdorner : Adorner
    {
        Point? startPoint;
        Point? endPoint;
        Pen rubberbandPen;

        UIFlowCanvas workflowCanvas;

        public RubberbandAdorner(UIFlowCanvas designerCanvas, Point? dragStartPoint)
            : base(designerCanvas)
        {
            this.workflowCanvas = designerCanvas;
            this.startPoint = dragStartPoint;
            this.rubberbandPen = new Pen(Brushes.LightSlateGray, 1);
            // Dashes and gaps are each two pen widths long, offset by one.
            this.rubberbandPen.DashStyle = new DashStyle(new double[] { 2 }, 1);
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                // Capturing keeps move events arriving when the pointer leaves the adorner.
                if (!this.IsMouseCaptured) this.CaptureMouse();

                endPoint = e.GetPosition(this);
                UpdateSelection();
                this.InvalidateVisual();
            }
            else
            {
                // A move without the button pressed releases capture but leaves the adorner in
                // place until mouse up.
                if (this.IsMouseCaptured) this.ReleaseMouseCapture();
            }
            e.Handled = true;
        }

        protected override void OnMouseUp(MouseButtonEventArgs e)
        {
            if (this.IsMouseCaptured) this.ReleaseMouseCapture();

            AdornerLayer adornerLayer = AdornerLayer.GetAdornerLayer(this.workflowCanvas);
            if (adornerLayer != null)
                adornerLayer.Remove(this);
            e.Handled = true;
        }

        protected override void OnRender(DrawingContext dc)
        {
            base.OnRender(dc);

            // without a background the OnMouseMove event would not be fired
            dc.DrawRectangle(Brushes.Transparent, null, new Rect(RenderSize));
            // The band is drawn only once a move has set the end point.
            if (this.startPoint.HasValue && this.endPoint.HasValue)
                dc.DrawRectangle(Brushes.Transparent, rubberbandPen, new Rect(this.startPoint.Value, this.endPoint.Value));
        }

        private void UpdateSelection()
        {
            // The selection is rebuilt on every move, so items drop out when the band shrinks away
            // from them. Rect normalizes its corners, so dragging in any direction works.
            // startPoint must have a value here, or .Value throws.
            this.workflowCanvas.SelectionService.ClearSelection();
            Rect rubberBand = new Rect(startPoint.Value, endPoint.Value);
            foreach (Control item in this.workflowCanvas.Children)
            {
                // Item bounds are converted into canvas coordinates, and only items wholly inside
                // the band are selected; partial overlap is not enough.
                Rect itemRect = VisualTreeHelper.GetDescendantBounds(item);
                Rect itemBounds = item.TransformToAncestor(workflowCanvas).TransformBounds(itemRect);

                if (rubberBand.Contains(itemBounds))
                {
                    if (item is Connection)
                        workflowCanvas.SelectionService.AddToSelection(item as ISelectable);
                    else
                    {
                        FlowItem itm = item as FlowItem;
                        // Only FlowItems with no parent (ParentID is Guid.Empty) are selected, so
                        // nested items are not picked up individually.
                        if (itm.ParentID == Guid.Empty)
                            workflowCanvas.SelectionService.AddToSelection(itm);
                    }
                }
            }
        }
    }
}
