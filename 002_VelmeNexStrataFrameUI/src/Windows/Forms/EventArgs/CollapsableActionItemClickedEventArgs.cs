/*
 * Carries the clicked action item to handlers of a click event. The item is set in the
 * constructor, and only code in this assembly can replace it later.
 */
using VelmeNex.StrataFrame.UI.Collections;
using System;

namespace VelmeNex.StrataFrame.UI.Windows.Forms.EventArgs
{
    public class CollapsableActionItemClickedEventArgs
    {
        private CollapsableActionItem _Item;
        public CollapsableActionItemClickedEventArgs(CollapsableActionItem item)
        {
            _Item = item;
        }

        public CollapsableActionItem Item
        {
            get { return _Item; }
            internal set
            {
                if (_Item == value)
                    return;
                _Item = value;
            }
        }
    }
}
