/*
 * Component type names that a definition's Name field must match exactly. The factory switches on
 * these to choose which component to create.
 */
namespace BelreVo.Platform.Browser.Toolbar
{
   //names for IToolbarComponent types
   public static class ToolbarComponentNames
   {
      public const string ADDRESS_BAR = "AddressBar";
      public const string BACK_FORWARD_BUTTONS = "BackForwardButtons";
      public const string USER_BUTTON = "UserButton";
      public const string ID_WIDGET = "IdWidget";
      public const string QUICK_ACTION_BUTTON = "QuickActionButton";
      public const string STOP_REFRESH_BUTTONS = "StopRefreshButtons";
      public const string STOP_RELOAD_BUTTONS = "StopReloadButtons";
   }
}
