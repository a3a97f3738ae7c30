/*
 * Holds the display and behaviour settings of one action entry: text alignment, checked and
 * enabled flags, item type, image index or key, text and visibility. Each notifying setter ignores
 * an unchanged value; otherwise it stores the value and raises ActionItemValueChanged with the
 * item itself, and CollapsableActionItemCollection relays that event to its own listeners. Key,
 * Bounds and Status change without raising the event. Bounds and Status have internal setters and
 * are hidden from the designer, so only code in the same assembly fills them in.
 */
using VelmeNex.StrataFrame.UI.Rendering.Enums;
using System.ComponentModel;
using System.Drawing;

namespace VelmeNex.StrataFrame.UI.Collections
{
    public class CollapsableActionItem
    {
        private StringAlignment _Alignment = StringAlignment.Center;
        private Rectangle _Bounds;
        private bool _Checked = false;
        private bool _Enabled = true;
        private CollapsableActionType _ItemType = CollapsableActionType.Button;
        private int _ImageIndex = -1;
        private string _ImageKey = string.Empty;
        private string _Key = "";
        /// <summary>
        /// Status starts at the enum's default value, because no initializer is given.
        /// </summary>
        private StrataElementStatus _Status;
        private string _Text = "Item";
        private bool _Visible = true;

        #region Events
        public event CollapsableActionItemCollection.CollapsableActionItemChangedEventHandler ActionItemValueChanged;
        /// <summary>
        /// Returns without doing anything when no handler is attached. Otherwise it passes this
        /// item, so one shared handler can tell which item changed.
        /// </summary>
        protected virtual void OnActionItemValueChanged()
        {
            if (ActionItemValueChanged == null)
                return;

            ActionItemValueChanged(this);
        }
        #endregion

        [Description("Determines the alignment of the text in the action.")]
        [DefaultValue(typeof(StringAlignment), "Center")]
        public StringAlignment Alignment
        {
            get { return _Alignment; }
            set
            {
                // The equality check keeps a repeated assignment of the same value from raising a
                // change notification. Every notifying setter below uses the same pattern.
                if (_Alignment == value)
                    return;
                _Alignment = value;
                OnActionItemValueChanged();
            }
        }
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public Rectangle Bounds
        {
            get { return _Bounds; }
            internal set
            {
                if (_Bounds == value)
                    return;
                _Bounds = value;
            }
        }
        /// <summary>
        /// The setter stores and reports the value whatever ItemType holds; nothing in this class
        /// ties Checked to a particular item type.
        /// </summary>
        [Description("Only valid when the action button is a checkbox type.  Determines the checked state of the action.")]
        [DefaultValue(false)]
        public bool Checked
        {
            get { return _Checked; }
            set
            {
                if (_Checked == value)
                    return;
                _Checked = value;
                OnActionItemValueChanged();
            }
        }
        [DefaultValue(true)]
        public bool Enabled
        {
            get { return _Enabled; }
            set
            {
                if (_Enabled == value)
                    return;
                _Enabled = value;
                OnActionItemValueChanged();
            }
        }
        [Description("Determines how the action item will behave.")]
        [DefaultValue(typeof(CollapsableActionType), "Button")]
        public CollapsableActionType ItemType
        {
            get { return _ItemType; }
            set
            {
                if (_ItemType == value)
                    return;
                _ItemType = value;
                OnActionItemValueChanged();
            }
        }
        [DefaultValue(-1)]
        public int ImageIndex
        {
            get { return _ImageIndex; }
            set
            {
                if (_ImageIndex == value)
                    return;
                _ImageIndex = value;
                OnActionItemValueChanged();
            }
        }
        [DefaultValue("")]
        public string ImageKey
        {
            get { return _ImageKey; }
            set
            {
                // String == compares characters, so assigning a different string instance with the
                // same text neither stores it nor notifies.
                if (_ImageKey == value)
                    return;
                _ImageKey = value;
                OnActionItemValueChanged();
            }
        }
        /// <summary>
        /// The unique key that identifies the action
        /// </summary>
        public string Key
        {
            get { return _Key; }
            // Changing the key raises no change event, so collection listeners are not told when
            // an item gets a new key. The string indexer of CollapsableActionItemCollection looks
            // items up by this value.
            set
            {
                if (_Key == value)
                    return;
                _Key = value;
            }
        }
        [Browsable(false)]
        public string Name
        {
            // Read-only alias of Key; there is no separate name field.
            get { return _Key; }
        }
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public StrataElementStatus Status
        {
            get { return _Status; }
            internal set
            {
                if (_Status == value)
                    return;
                _Status = value;
            }
        }
        public string Text
        {
            get { return _Text; }
            set
            {
                if (_Text == value)
                    return;
                _Text = value;
                OnActionItemValueChanged();
            }
        }

        [DefaultValue(true)]
        public bool Visible
        {
            get { return _Visible; }
            set
            {
                if (_Visible == value)
                    return;
                _Visible = value;
                OnActionItemValueChanged();
            }
        }
    }
}
