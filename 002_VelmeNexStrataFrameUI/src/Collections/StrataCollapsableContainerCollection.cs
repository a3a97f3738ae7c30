/*
 * Keeps a set of collapsable containers so that opening one closes the rest. Each inserted
 * container has its Opened and Opening events wired to this collection. When the event chosen by
 * TriggerEvent fires, every other container in the list gets IsBodyShown set to false. Removing or
 * clearing items unwires those events first.
 */
using VelmeNex.StrataFrame.UI.Rendering.Enums;
using VelmeNex.StrataFrame.UI.Windows.Forms;
using System;
using System.ComponentModel;

namespace VelmeNex.StrataFrame.UI.Collections
{
    public class StrataCollapsableContainerCollection : System.Collections.ObjectModel.Collection<StrataCollapsableContainer>
    {
        /// <summary>
        /// Chooses which of the two container events closes the others. Both events stay
        /// subscribed, but the handler for the other one does nothing.
        /// </summary>
        private StrataCollapsableContainerEventType _TriggerEvent;
        public StrataCollapsableContainerEventType TriggerEvent
        {
            get { return _TriggerEvent; }
            set
            {
                if (_TriggerEvent == value)
                    return;
                _TriggerEvent = value;
            }
        }

        #region Private Methods
        private void AddItemHandlers(StrataCollapsableContainer item)
        {
            item.Opened += item_Opened;
            item.Opening += item_Opening;
        }
        /// <summary>
        /// Compares by reference, so only the sending container is skipped. A container listed
        /// twice is skipped at both positions.
        /// </summary>
        private void CloseAllExcept(StrataCollapsableContainer itemToIgnore)
        {
            foreach (StrataCollapsableContainer item in this)
            {
                if (item == itemToIgnore)
                    continue;
                item.IsBodyShown = false;
            }
        }
        private void item_Opened(object sender, EventArgs e)
        {
            if (_TriggerEvent == StrataCollapsableContainerEventType.Opened)
                CloseAllExcept((StrataCollapsableContainer)sender);
        }
        /// <summary>
        /// Runs before the container opens. The CancelEventArgs is left untouched here, so this
        /// handler does not cancel the opening.
        /// </summary>
        private void item_Opening(object sender, CancelEventArgs e)
        {
            if (_TriggerEvent == StrataCollapsableContainerEventType.Opening)
                CloseAllExcept((StrataCollapsableContainer)sender);
        }
        private void RemoveItemHandlers(StrataCollapsableContainer item)
        {
            item.Opened -= item_Opened;
            item.Opening -= item_Opening;
        }
        #endregion
        #region Public Methods
        protected override void ClearItems()
        {
            foreach (StrataCollapsableContainer item in this)
                RemoveItemHandlers(item);
            base.ClearItems();
        }
        protected override void InsertItem(int index, StrataCollapsableContainer item)
        {
            AddItemHandlers(item);
            base.InsertItem(index, item);
        }
        protected override void RemoveItem(int index)
        {
            // The item is read before removal so its handlers can still be detached.
            RemoveItemHandlers(this[index]);
            base.RemoveItem(index);
        }
        #endregion
    }
}
