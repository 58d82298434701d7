using System.Windows.Forms;

namespace SimpleCoversheet.Controls
{
    /// <summary>
    /// Panel controls, that is derived from the System.Windows.Forms.Panel, 
    /// but not going back to the control ones it is clicked
    /// </summary>
    public sealed class CScrollablePanel : Panel
    {
        /// <summary>
        /// The base Panel calls this when a child becomes active. Returning the unchanged position
        /// keeps the current scroll offsets.
        /// </summary>
        protected override System.Drawing.Point ScrollToControl(Control activeControl)
        {
            // Returning the current location prevents the panel from
            // scrolling to a child control when the child control receives focus.
            return this.AutoScrollPosition;
        }

    }
}
