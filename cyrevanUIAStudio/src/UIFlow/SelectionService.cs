/*
 * Keeps the selected ISelectable items in one list without duplicates, and keeps each item's
 * IsSelected in step as items are added, removed or cleared.
 */
using System.Collections.Generic;

namespace cyrevan.UIAStudio.UIFlow
{
    /// <summary>
    /// The selected items of one UIFlowCanvas. Each change also sets the items' IsSelected.
    /// </summary>
    internal class SelectionService
    {
        private readonly List<ISelectable> currentSelection = new List<ISelectable>();

        internal List<ISelectable> CurrentSelection
        {
            // Hands out the live list itself, so edits made through it skip the IsSelected
            // updates.
            get { return currentSelection; }
        }

        /// <summary>Makes item the only selected one.</summary>
        internal void SelectItem(ISelectable item)
        {
            ClearSelection();
            AddToSelection(item);
        }

        internal void AddToSelection(ISelectable item)
        {
            item.IsSelected = true;
            if (!currentSelection.Contains(item)) currentSelection.Add(item);
        }

        internal void RemoveFromSelection(ISelectable item)
        {
            item.IsSelected = false;
            currentSelection.Remove(item);
        }

        internal void ClearSelection()
        {
            // Every item is unflagged before the list is emptied, because after Clear the items
            // could no longer be reached.
            currentSelection.ForEach(item => item.IsSelected = false);
            currentSelection.Clear();
        }
    }
}
