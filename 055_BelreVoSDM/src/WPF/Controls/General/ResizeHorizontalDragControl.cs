using System.Windows.Controls.Primitives;

namespace BelreVo.SDM.WPF.Controls.General
{
    /// <summary>
    /// Represents the method that handles a resize drag on the horizontal axis.
    /// </summary>
    public delegate void ResizeHorizontalDragEventHandler(object sender, ResizeHorizontalDragEventArgs args);
}
