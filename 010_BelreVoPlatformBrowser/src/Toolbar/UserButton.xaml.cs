/*
 * A configurable image button that, when clicked, asks the loaded page to handle a controller
 * command named by the button's ID. Its Properties setter is protected so a subclass can replace
 * the settings object.
 */
using BelreVo.Platform.Presentation;
using BelreVo.Utilities.Atlas;
using System.Windows;
using System.Windows.Controls;

namespace BelreVo.Platform.Browser.Toolbar
{
   //Toolbar component added to the Toolbar by the customers
   public partial class UserButton : UserControl, IToolbarComponent
   {
      private readonly BrowserWindow browser;

      public string ID { get; set; }

      public ComponentProperties Properties { get; protected set; }

      public ImageButton CustomImageButton { get { return customImageButton; } private set { customImageButton = value; } }

      public UserButton(BrowserWindow browser)
      {
         if (browser != null)
         {
            InitializeComponent();
         }
         this.browser = browser;
         this.Properties = new UserButtonProperties(this);
         if (browser != null)
         {
            InitializeComponent();
         }
      }

      private void OnClick(object sender, RoutedEventArgs e)
      {
         // The call runs only if the page defines window.onControllerCommand. The ID is placed
         // inside single quotes in the script text.
         string jsString = "if(window.onControllerCommand){onControllerCommand('" + ID + "');}";
         browser.ExecuteJavaScript(jsString);
      }
   }
}
