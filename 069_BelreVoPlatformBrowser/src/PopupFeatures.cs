/*
 * Reads the placement and chrome requested in a popup-created event into nullable values and
 * visibility flags.
 */
using BelreVo.Interop.BrowserMp.Ax;

namespace BelreVo.Platform.Browser
{
    public class PopupFeatures
    {
        public PopupFeatures(_DBrowserEvents_PopupCreatedEvent e)
        {
            XPos = ValueOrNull(e.x, e.xSet);
            YPos = ValueOrNull(e.y, e.ySet);
            Width = ValueOrNull(e.width, e.widthSet);
            Height = ValueOrNull(e.height, e.heightSet);
            ToolBarVisible = !e.isPopup;
            StatusBarVisible = !e.isPopup;
        }

        /// <summary>
        /// Each event field comes with a Set flag, and an unset field becomes null instead of its
        /// raw value; for example, x = 0 with xSet false gives XPos null.
        /// </summary>
        private static T? ValueOrNull<T>(T value, bool isSet) where T : struct
        {
            return !isSet ? (T?) null : (T?) value;
        }

        public int? XPos { get; private set; }
        public int? YPos { get; private set; }
        public int? Width { get; private set; }
        public int? Height { get; private set; }
        public bool ToolBarVisible { get; private set; }
        public bool StatusBarVisible { get; private set; }

    }

}
