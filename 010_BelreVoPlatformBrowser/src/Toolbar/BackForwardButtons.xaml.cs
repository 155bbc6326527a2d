/*
 * Back and forward buttons for a BrowserWindow. Clicks call GoBack or GoForward. The browser's
 * NavStateChanged event enables or disables each button from its canGoBack and canGoForward flags.
 */
using System.Windows.Controls;
using BelreVo.Platform.Browser.Toolbar;

namespace BelreVo.Platform.Browser.Toolbar
{
    /// <summary>
    /// Interaction logic for BackForwardButtons.xaml.
    /// </summary>
    public partial class BackForwardButtons : UserControl, IToolbarComponent
    {
        private readonly BrowserWindow browser;

        public BackForwardButtons(BrowserWindow b)
        {
            InitializeComponent();
            browser = b;

            if (browser != null)
            {
                // The event's third argument is discarded; only the two flags reach the handler.
                browser.NavStateChanged += (canGoBack, canGoForward, navStateChanged) => browser_NavStateChanged(canGoBack, canGoForward);
            }

            // Layout settings for this control go through this wrapper, which the toolbar reaches
            // via the Properties member.
            Properties = new BackForwardButtonsProperties(this);
        }

        public string ID { get; set; }

        public ComponentProperties Properties { get; private set; }

        private void browser_NavStateChanged(bool canGoBack, bool canGoForward)
        {
            backButton.IsEnabled = canGoBack;
            forwardButton.IsEnabled = canGoForward;
        }

        private void OnBack(object sender, System.Windows.RoutedEventArgs e)
        {
            browser.GoBack();
        }

        private void OnForward(object sender, System.Windows.RoutedEventArgs e)
        {
            browser.GoForward();
        }
    }    
}
