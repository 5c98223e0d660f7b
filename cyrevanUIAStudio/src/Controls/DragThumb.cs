using System;
using System.Linq;

using System.Windows;
using System.Windows.Media;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;

using cyrevan.UIAStudio.UIFlow;

namespace cyrevan.UIAStudio.Controls
{
	public class DragThumb : Thumb
	{
        public DragThumb()
		{
			DragDelta += new DragDeltaEventHandler(DragThumb_DragDelta);
		}

		/// <summary>
		/// Moves every selected FlowItem by one shared delta so their layout is kept. Drags on
		/// unselected items do nothing.
		/// </summary>
		private void DragThumb_DragDelta(object sender, DragDeltaEventArgs e)
		{
			FlowItem fiCtrl = DataContext as FlowItem;
			UIFlowCanvas designer = VisualTreeHelper.GetParent(fiCtrl) as UIFlowCanvas;

			if (fiCtrl != null && designer != null && fiCtrl.IsSelected)
			{
				double minTop = double.MaxValue, minLeft = double.MaxValue;

				// we only move FlowItems
				var selectedItems = (from item in designer.SelectionService.CurrentSelection
                                     where item is FlowItem
									 select item as FlowItem).ToList();

				// find the smallest left and top value amongst  
				// all selected FlowItems
				foreach (var item in selectedItems)
				{
					double top = Canvas.GetTop(item);
					double left = Canvas.GetLeft(item);

					// An item with no Top or Left set is taken as sitting at 0.
					minTop = double.IsNaN(top) ? 0 : Math.Min(top, minTop);
					minLeft = double.IsNaN(left) ? 0 : Math.Min(left, minLeft);
				}

				// only whenminLeft and minTop are not zero, we can move the item 
				// this ensures that no item can be moved off the canvas
				double deltaVertical = Math.Max(-minTop, e.VerticalChange);
				// Clamps the delta so the topmost and leftmost items stop at 0. Example: minLeft
				// 10 and change -25 give -10.
				double deltaHorizontal = Math.Max(-minLeft, e.HorizontalChange);

				foreach (var item in selectedItems)
				{
					double top = Canvas.GetTop(item);
					double left = Canvas.GetLeft(item);

					if (double.IsNaN(top)) top = 0;
					if (double.IsNaN(left)) left = 0;

					Canvas.SetLeft(item, left + deltaHorizontal);
					Canvas.SetTop(item, top + deltaVertical);
				}

				// Forces a new layout pass for the moved items.
				designer.InvalidateMeasure();
				e.Handled = true;
			}
		}
	}
}
