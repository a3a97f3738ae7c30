using System.Windows.Forms;

namespace VelmeNex.StrataFrame.UI.Windows.Forms
{
    /// <summary>
    /// A UserControl that paints double-buffered through OnStrataPaint, with the whole client area.
    /// </summary>
    public class StrataUserControlBase : UserControl
    {
        public StrataUserControlBase()
        {
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.UserPaint | ControlStyles.ResizeRedraw, true);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            OnStrataPaint(new PaintEventArgs(e.Graphics, ClientRectangle));
        }

        protected virtual void OnStrataPaint(PaintEventArgs e)
        {
        }
    }
}
