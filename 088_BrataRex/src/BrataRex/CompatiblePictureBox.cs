using System.Windows.Forms;
using EvtaTra.Utilities;

namespace BrataRex
{
    /// <summary>
    /// A picture box that is WPF compatible.
    /// </summary>
    public class CompatiblePictureBox : PictureBox
    {
        /// <summary>
        /// Pass key(s) pressed to its parents.
        /// </summary>
        protected override void OnPreviewKeyDown(PreviewKeyDownEventArgs e)
        {
            // You still need key(s) to route up - ELEMHOST is the worst (I'm still unable to get Home/End keys to work).
            e.IsInputKey = true;

            // Marking every key as an input key keeps it in this control's key events rather than
            // letting the form consume navigation keys first.
            base.OnPreviewKeyDown(e);
        }
    }
}
