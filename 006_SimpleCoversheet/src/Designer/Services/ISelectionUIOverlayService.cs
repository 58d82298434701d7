using System.Windows.Forms;

namespace SimpleCoverSheet.Designer.Services
{
    /// <summary>
    /// Selection overlay service of the layout designer host: the controls that follow the
    /// selection drawn on the design surface (the rulers).
    /// </summary>
    public interface ISelectionUIOverlayService
    {
        Control[] Listeners { set; }
    }
}
