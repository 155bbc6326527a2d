/*
 * Keeps per-ItemsControl drag-and-drop state in the control's Tag, created on first request.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media.Animation;

namespace BelreVo.QRLib.UI.DragAndDrop
{
    class DragAndDropBindings
    {
        public int maxIndex = 0;
        public bool dropRoutingAllowed = false;

        /// <summary>
        /// A non-null Tag of another type makes the cast throw, so the Tag must be kept for this
        /// use.
        /// </summary>
        public static DragAndDropBindings GetInstance(ItemsControl itemsControl)
        {
            if (itemsControl.Tag == null) { // Initialize tag if it's empty.
                itemsControl.Tag = new DragAndDropBindings();
            }

            return (DragAndDropBindings)itemsControl.Tag;
        }
    }
}
