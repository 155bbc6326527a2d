/*
 * Settings for the stop/refresh pair. Only the name, width and horizontal alignment are accepted;
 * any other setter throws NotSupportedException from the base class.
 */
namespace BelreVo.Platform.Browser.Toolbar
{
   class StopRefreshButtonsProperties : ComponentProperties
   {
      private readonly StopRefreshButtons stopRefreshButtons;

      public StopRefreshButtonsProperties(StopRefreshButtons stopRefreshButtons)
      {
         this.stopRefreshButtons = stopRefreshButtons;
      }

      public override void SetName(string name)
      {
         stopRefreshButtons.Name = name;
      }

      public override void SetWidth(double width)
      {
         stopRefreshButtons.Width = width;
      }

      public override void SetHorizontalAlignment(string horizontalAlignment)
      {
         ToolbarComponentUtils.SetButtonHorizontalAlignment(stopRefreshButtons, horizontalAlignment);
      }
   }
}
