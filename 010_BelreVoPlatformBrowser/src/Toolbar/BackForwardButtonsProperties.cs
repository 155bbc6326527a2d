/*
 * Applies toolbar layout settings to the back/forward buttons. It sets the name and routes
 * horizontal alignment through the button-specific helper in ToolbarComponentUtils. Unlike
 * AddressBarProperties, it has no width override.
 */
using System.Windows;
using System.Windows.Controls;
using BelreVo.Platform.Browser.Toolbar;

namespace BelreVo.Platform.Browser.Toolbar
{
    internal class BackForwardButtonsProperties : ComponentProperties
    {
        private readonly BackForwardButtons backForwardButtons;

        public BackForwardButtonsProperties(BackForwardButtons backForwardButtons)
        {
            this.backForwardButtons = backForwardButtons;
        }

        public override void SetName(string name)
        {
            backForwardButtons.Name = name;
        }

        public override void SetHorizontalAlignment(string horizontalAlignment)
        {
            ToolbarComponentUtils.SetButtonHorizontalAlignment(backForwardButtons, horizontalAlignment);
        }
    }

}
