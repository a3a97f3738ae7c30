/*
 * Stores font items in a non-generic CollectionBase list with a typed Add and typed indexers, and
 * finds items by key using case-insensitive ordinal comparison. Add does not check for existing
 * keys, so duplicates can exist. HasKey and both key-based indexer accessors act on the first
 * match only.
 */
using System;
using System.Collections;

namespace VelmeNex.StrataFrame.UI.Collections
{
    public class StrataListViewFontItemCollection : CollectionBase
    {
        #region Public Methods
        public void Add(StrataListViewFontItem item)
        {
            InnerList.Add(item);
        }
        public bool HasKey(string key)
        {
            bool hasKey = false;
            foreach (StrataListViewFontItem item in this)
            {
                if (item.Key.Equals(key, StringComparison.OrdinalIgnoreCase))
                {
                    hasKey = true;
                    break;
                }
            }
            return hasKey;
        }
        #endregion
        #region Public Properties
        public StrataListViewFontItem this[int index]
        {
            get { return (StrataListViewFontItem)InnerList[index]; }
            set { InnerList[index] = value; }
        }
        public StrataListViewFontItem this[string key]
        {
            get
            {
                StrataListViewFontItem item = null;
                foreach (StrataListViewFontItem fontItem in this)
                {
                    if (fontItem.Key.Equals(key, StringComparison.OrdinalIgnoreCase))
                    {
                        item = fontItem;
                        break;
                    }
                }
                return item;
            }
            set
            {
                // Replaces only the first item whose key matches; an unmatched key leaves the
                // collection unchanged and raises no error. The new item's own Key is not
                // compared, so the slot may end up holding an item with a different key.
                for (int i = 0; i < Count; i++)
                {
                    if (this[i].Key.Equals(key, StringComparison.OrdinalIgnoreCase))
                    {
                        this[i] = value;
                        break;
                    }
                }
            }
        }
        #endregion
    }
}
