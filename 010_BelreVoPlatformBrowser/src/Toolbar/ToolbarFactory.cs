/*
 * Builds a CustomizableToolbar from one of three built-in JSON configurations, chosen by a type
 * keyword. Any other type string is parsed as a configuration itself. A single
 * ToolbarComponentFactory is kept for the factory's lifetime. The local exchange value is
 * forwarded to it, so widgets already built by this factory follow later changes.
 */
namespace BelreVo.Platform.Browser.Toolbar
{
   //builds a toolbar out of given type
   public class ToolbarFactory
   {
      private readonly ToolbarComponentFactory componentFactory;

      /// <summary>
      /// Write-only. Assigning it fires the component factory's change event, which updates every
      /// widget control it has created.
      /// </summary>
      public string LocalExchange
      {
         set
         {
            componentFactory.LocalExchange = value;
         }
      }

      /// <summary>
      /// A standard browser bar: navigation buttons, a stop/reload pair that always reloads, and
      /// the address bar.
      /// </summary>
      private const string BROWSER_CONFIG_STRING =
      @"
                           {   ""Definitions"" : [
                                 {
                                    ""Name"" : ""BackForwardButtons""
                                 },
                                 {
                                    ""Name"" : ""StopReloadButtons""
                                 },
                                 {
                                    ""Name"" : ""AddressBar""
                                 }
                              ]
                           }";

      /// <summary>
      /// A single widget 150 units wide.
      /// </summary>
      private const string REPORT_CONFIG_STRING =
      @"
                           {   ""Definitions"" : [
                                 {
                                    ""Name"" : ""IdWidget"",
                                    ""Width"" : 150
                                 }
                              ]
                           }";

      /// <summary>
      /// Navigation buttons and the stop/reload pair, followed by a 350-unit widget.
      /// </summary>
      private const string REPORT_NAVIGATION_CONFIG_STRING =
      @"
                           {   ""Definitions"" : [
                                 {
                                    ""Name"" : ""BackForwardButtons""
                                 },
                                 {
                                    ""Name"" : ""StopReloadButtons""
                                 },
                                 {
                                    ""Name"" : ""IdWidget"",
                                    ""Width"" : 350
                                 }
                              ]
                           }";

      public ToolbarFactory(string localExchange)
      {
         componentFactory = new ToolbarComponentFactory(localExchange);
      }

      //data/initialization string has been set, build a toolbar based on information in data/init strings 
      public CustomizableToolbar Create(BrowserWindow browser, string type)
      {
         // The keywords match case-sensitively. An unrecognised type is treated as a raw JSON
         // configuration, so a bad string surfaces as a ToolbarComponentException from
         // CreateComponents.
         switch (type)
         {
            case "browser":
               return new CustomizableToolbar(componentFactory.CreateComponents(browser, BROWSER_CONFIG_STRING), browser);
            case "report":
               return new CustomizableToolbar(componentFactory.CreateComponents(browser, REPORT_CONFIG_STRING), browser);
            case "report_navigation":
               return new CustomizableToolbar(componentFactory.CreateComponents(browser, REPORT_NAVIGATION_CONFIG_STRING), browser);
            default:
               return new CustomizableToolbar(componentFactory.CreateComponents(browser, type), browser);
         }
      }
   }
}
