/*
 * Applies toolbar layout settings to an AddressBar. Name and width are set directly, while
 * horizontal alignment is passed as a string property name and value to ToolbarComponentUtils,
 * which does the conversion.
 */
using System.Windows;
using System.Windows.Controls;
using BelreVo.Platform.Browser.Toolbar;

namespace BelreVo.Platform.Browser.Toolbar
{
    internal class AddressBarProperties : ComponentProperties
    {
        private readonly AddressBar addressBar;

        public AddressBarProperties(AddressBar addressBar)
        {
            this.addressBar = addressBar;
        }

        public override void SetName(string name)
        {
            addressBar.Name = name;
        }

        public override void SetWidth(double width)
        {
            addressBar.Width = width;
        }

        public override void SetHorizontalAlignment(string horizontalAlignment)
        {
            ToolbarComponentUtils.SetPropertyValue(addressBar, "HorizontalAlignment", horizontalAlignment);
        }
    }
}
