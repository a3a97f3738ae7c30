using VelmeNex.StrataFrame.UI.Rendering.Enums;
using System.Collections.ObjectModel;
using System.ComponentModel;

namespace VelmeNex.StrataFrame.UI.Collections
{
    /// <summary>
    /// A collection of subitems for a list item.
    /// </summary>
    public class StrataListViewSubItemCollection : Collection<StrataListViewSubItem>
    {
        #region Member Fields

        /// <summary>
        /// Contains the parent reference.
        /// </summary>
        private StrataListViewItem _Parent;

        #endregion

        /// <summary>
        /// Inserts a item into the collection.
        /// </summary>
        /// <param name="index">The index where the item was added.</param>
        /// <param name="item">The item that was added.</param>
        protected override void InsertItem(int index, StrataListViewSubItem item)
        {
            // The subitem is stored first and then given the collection's parent; a null parent
            // here leaves its change notifications silent.
            base.InsertItem(index, item);

            // Collection<T>.Add goes through this override, so each Add overload below gets its
            // parent set.
            item.Parent = _Parent;

            // A subitem added to an item that is already in a list gets its column here, as the
            // list gives it to the subitems present when the item is inserted.
            var columns = _Parent?.Parent?.Columns;
            if (columns != null && columns.Count > 0)
                item.Column = columns[index + 1];
        }

        /// <summary>
        /// A method that adds a subitem to theh collection with a simple text specification.
        /// </summary>
        /// <param name="text">The text we want to use.</param>
        public void Add(string text)
        {
            // With text only, the embedded control type stays at the subitem's default.
            StrataListViewSubItem item = new StrataListViewSubItem();
            item.Text = text;

            base.Add(item);
        }

        /// <summary>
        /// A method that adds a subitem to the collection with a text and an
        /// embedded control type.
        /// </summary>
        /// <param name="text">The text we want displayed.</param>
        /// <param name="embeddedControlType">The type of control we want 
        /// embedded in the subitem.</param>
        public void Add(string text, StrataEmbeddedControlType embeddedControlType)
        {
            StrataListViewSubItem item = new StrataListViewSubItem();
            item.Text = text;
            item.EmbeddedControlType = embeddedControlType;

            base.Add(item);
        }

        /// <summary>
        /// A method that adds a subitem to the collection with a text and an
        /// imagekey specification.
        /// </summary>
        /// <param name="text">The text we want displayed.</param>
        /// <param name="imageKey">The image index we want displayed.</param>
        public void Add(string text, string imageKey)
        {
            StrataListViewSubItem item = new StrataListViewSubItem();
            item.Text = text;
            item.ImageKey = imageKey;
            // An image key subitem is set to show no embedded control, whatever the default is.
            item.EmbeddedControlType = StrataEmbeddedControlType.None;

            base.Add(item);
        }

        /// <summary>
        /// A method that adds a subitem to the collection with a text, imagekey
        /// and an embedded control specification.
        /// </summary>
        /// <param name="text">The text we want displayed.</param>
        /// <param name="imageKey">The image index we want displayed</param>
        /// <param name="embeddedControlType">The embedded control type.</param>
        public void Add(string text, string imageKey, StrataEmbeddedControlType embeddedControlType)
        {
            StrataListViewSubItem item = new StrataListViewSubItem();
            item.Text = text;
            item.ImageKey = imageKey;
            item.EmbeddedControlType = embeddedControlType;

            base.Add(item);
        }

        /// <summary>
        /// A method that adds a subitem to the collection with a text, imagekey,
        /// a checkbox style, and a checked state.
        /// </summary>
        /// <param name="text">The text we want displayed.</param>
        /// <param name="imageKey">The image index we want displayed</param>
        /// <param name="checkSupportType">The check support type.</param>
        /// <param name="checkedState">Whether or not the checkbox is checked.</param>
        public void Add(string text, 
                        string imageKey, 
                        StrataCheckBoxSupportType checkSupportType,
                        StrataCheckedState checkedState)
        {
            StrataListViewSubItem item = new StrataListViewSubItem();
            item.Text = text;
            item.ImageKey = imageKey;
            item.CheckSupport = checkSupportType;
            item.CheckedState = checkedState;

            // None leaves the embedded control type at its default, so the check state is
            // stored but no check box is shown.
            if (checkSupportType != StrataCheckBoxSupportType.None)
                item.EmbeddedControlType = StrataEmbeddedControlType.Checkbox;

            base.Add(item);
        }

        /// <summary>
        /// A method that adds a subitem to the collection with a text, imagekey,
        /// a radiobox style, and a selected state.
        /// </summary>
        /// <param name="text">The text we want displayed.</param>
        /// <param name="imageKey">The image index we want displayed</param>
        /// <param name="radioSupportType">Whether not the radiobox has three or two states.</param>
        /// <param name="radioState">Whether or not the radiobox is currently selected.</param>
        public void Add(string text,
                        string imageKey,
                        StrataRadioSupportType radioSupportType,
                        StrataRadioState radioState)
        {
            StrataListViewSubItem item = new StrataListViewSubItem();
            item.Text = text;
            item.ImageKey = imageKey;
            item.RadioSupport = radioSupportType;
            item.RadioState = radioState;

            // A radio button is shown only for a supported radio type; with None the state
            // is stored but not displayed.
            if (radioSupportType != StrataRadioSupportType.None)
                item.EmbeddedControlType = StrataEmbeddedControlType.RadioButton;

            base.Add(item);
        }

        /// <summary>
        /// A method that adds a subitem to the collection with a text, imagekey
        /// and an embedded control specification.
        /// </summary>
        /// <param name="text">The text we want displayed.</param>
        /// <param name="imageKey">The image index we want displayed</param>
        /// <param name="checkSupportType">What the style is of the check box.</param>
        /// <param name="checked">Whether it's checked or not.</param>
        /// <param name="sortValue">A value we can use for sorting.</param>
        public void Add(string text, string imageKey, 
                        StrataCheckBoxSupportType checkSupportType, bool @checked, 
                        object sortValue)
        {
            StrataListViewSubItem item = new StrataListViewSubItem();
            item.Text = text;
            item.ImageKey = imageKey;
            item.CheckSupport = checkSupportType;
            // This overload sets Checked as a bool and not CheckedState, and adds a sort value
            // used when ordering by this column.
            item.Checked = @checked;
            item.SortValue = sortValue;

            if (checkSupportType != StrataCheckBoxSupportType.None)
                item.EmbeddedControlType = StrataEmbeddedControlType.Checkbox;

            base.Add(item);
        }

        /// <summary>
        /// A method that adds a subitem to the collection with an embedded
        /// progress bar specification.
        /// </summary>
        /// <param name="textWhenProgressNotShown">The text displayed when the progress bar is not shown.</param>
        /// <param name="progressValue">The current progress value.</param>
        /// <param name="progressMax">The maximum progress value.</param>
        /// <param name="progressPercentageText">Whether or not the percentage is shown.</param>
        /// <param name="progressFullThemeSupport">Whether or not full theme support is used.</param>
        /// <param name="isProgressVisible">Whether or not the progress bar is visible.</param>
        public void Add(string textWhenProgressNotShown,
                        int progressValue,
                        int progressMax,
                        bool progressPercentageText,
                        bool progressFullThemeSupport,
                        bool isProgressVisible)
        {
            // The text is shown only while the progress bar is hidden; the value and maximum are
            // stored as given, unchecked against each other.
            StrataListViewSubItem item = new StrataListViewSubItem();
            item.Text = textWhenProgressNotShown;
            item.ProgressValue = progressValue;
            item.ProgressMaximum = progressMax;
            item.ProgressVisible = isProgressVisible;
            item.ProgressFullThemeSupport = progressFullThemeSupport;
            item.ProgressShowPercent = progressPercentageText;
            item.EmbeddedControlType = StrataEmbeddedControlType.ProgressBar;

            base.Add(item);
        }

        /// <summary>
        /// A property that gets or sets the parent for this item collection.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public StrataListViewItem Parent
        {
            get { return this._Parent; }
            internal set
            {
                if (_Parent == value)
                    return;

                _Parent = value;
            }
        }
    }


}
