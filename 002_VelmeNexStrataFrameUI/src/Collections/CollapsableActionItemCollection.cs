/*
 * Keeps an ordered list of action items and funnels each item's change notification into one
 * collection-level ActionItemValueChanged event. The Collection<T> hooks for insert, set, remove
 * and clear subscribe or unsubscribe the collection's handler. As a result, every item currently
 * in the list reports once per occurrence, and removed items stop reporting. Internal helpers
 * reset item Status values to Normal, and a string indexer finds an item by its key.
 */
using VelmeNex.StrataFrame.UI.Rendering.Enums;
using System;
using System.ComponentModel;

namespace VelmeNex.StrataFrame.UI.Collections
{
    /// <summary>
    /// A collection of <see cref="CollapsableActionItem"/>
    /// </summary>
    [Editor("VelmeNex.StrataFrame.Extensibility.CollapsableActionItemCollectionEditor, VelmeNex StrataFrame Extensibility, Version=1.8.2026.1, Culture=neutral, PublicKeyToken=99fe9917f71608a7", typeof(System.Drawing.Design.UITypeEditor))]
    public class CollapsableActionItemCollection : System.Collections.ObjectModel.Collection<CollapsableActionItem>
    {
        #region Delegates
        /// <summary>
        /// The changed item is passed directly, with no sender or event-args object.
        /// </summary>
        public delegate void CollapsableActionItemChangedEventHandler(CollapsableActionItem item);
        #endregion

        #region Events
        public event CollapsableActionItemChangedEventHandler ActionItemValueChanged;
        #endregion

        #region Internal Methods
        /// <summary>
        /// Sets every item to Normal unconditionally, without telling the caller whether anything
        /// changed.
        /// </summary>
        internal void ResetActionStatesToNormal()
        {
            foreach (CollapsableActionItem item in this)
                item.Status = StrataElementStatus.Normal;
        }
        /// <summary>
        /// Returns true only if at least one item was in Hover, so the caller can tell whether
        /// anything changed. Items in other states are left as they are.
        /// </summary>
        internal bool ResetHoveredActionsToNormal()
        {
            bool somethingChanged = false;
            foreach (CollapsableActionItem item in this)
            {
                if (item.Status == StrataElementStatus.Hover)
                {
                    item.Status = StrataElementStatus.Normal;
                    somethingChanged = true;
                }
            }
            return somethingChanged;
        }
        #endregion

        #region Private Methods
        private void AddHandlersToItem(CollapsableActionItem item)
        {
            item.ActionItemValueChanged += HandleActionItemValueChanged;
        }
        private void HandleActionItemValueChanged(CollapsableActionItem item)
        {
            OnActionItemValueChanged(item);
        }
        private void RemoveAllHandlers()
        {
            foreach (CollapsableActionItem item in this)
                RemoveHandlersFromItem(item);
        }
        private void RemoveHandlersFromItem(CollapsableActionItem item)
        {
            item.ActionItemValueChanged -= HandleActionItemValueChanged;
        }
        #endregion

        #region Protected Methods
        protected virtual void OnActionItemValueChanged(CollapsableActionItem item)
        {
            if (ActionItemValueChanged == null)
                return;

            ActionItemValueChanged(item);
        }
        #endregion

        #region Public Methods
        /// <summary>
        /// Handlers are detached while the items are still present, because base.ClearItems empties
        /// the list that RemoveAllHandlers walks.
        /// </summary>
        protected override void ClearItems()
        {
            RemoveAllHandlers();
            base.ClearItems();
        }
        protected override void InsertItem(int index, CollapsableActionItem item)
        {
            // Adding the same instance twice subscribes it twice, so each of its changes is
            // relayed once per occurrence.
            base.InsertItem(index, item);
            AddHandlersToItem(item);
        }
        protected override void RemoveItem(int index)
        {
            // The item is read before base.RemoveItem so its handler can still be detached. After
            // removal, the index points at a different item or at none.
            RemoveHandlersFromItem(this[index]);
            base.RemoveItem(index);
        }
        /// <summary>
        /// A replaced item is released and its replacement relayed, as on removal and insert.
        /// </summary>
        protected override void SetItem(int index, CollapsableActionItem item)
        {
            RemoveHandlersFromItem(this[index]);
            base.SetItem(index, item);
            AddHandlersToItem(item);
        }
        #endregion

        #region Public Properties
        /// <summary>
        /// Returns the action with the provided key
        /// </summary>
        /// <param name="key">key of the action</param>
        [Browsable(false)]
        public CollapsableActionItem this[string key]
        {
            get
            {
                CollapsableActionItem item = null;
                // Matches with case-sensitive ordinal String.Equals and returns the first hit. A
                // null or unmatched key yields null.
                foreach (CollapsableActionItem i in this)
                {
                    if (i.Key.Equals(key))
                    {
                        item = i;
                        break;
                    }
                }
                return item;
            }
        }
        #endregion
    }
}
