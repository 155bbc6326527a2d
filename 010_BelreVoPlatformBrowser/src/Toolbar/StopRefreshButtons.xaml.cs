/*
 * Swaps between a stop button and a refresh button as the browser starts and finishes loading.
 * Clicks are turned into browser Stop, Refresh or Reload calls. The refresh type chosen at
 * construction decides between a refresh and a full reload. Holding Shift forces a reload.
 */
using BelreVo.Platform.Presentation;
using System;

namespace BelreVo.Platform.Browser.Toolbar
{
   public enum RefreshType
   {
      REFRESH,
      RELOAD
   }

   /// <summary>
   /// Interaction logic for StopRefreshButtons.xaml
   /// </summary>
   public partial class StopRefreshButtons : IToolbarComponent
   {
      public string ID { get; set; }

      private readonly RefreshType refreshType;

      private readonly BrowserWindow browser;

      public ComponentProperties Properties { get; private set; }

      public StopRefreshButtons(BrowserWindow b) : this(b, RefreshType.REFRESH)
      {
      }

      /// <summary>
      /// Load events are hooked only when a browser is given. The buttons start in the idle state,
      /// with refresh visible and stop hidden.
      /// </summary>
      public StopRefreshButtons(BrowserWindow b, RefreshType refreshType)
      {
         InitializeComponent();
         this.refreshType = refreshType;
         browser = b;
         if (browser != null)
         {
            browser.LoadStarted += OnLoadStarted;
            browser.LoadEnded += OnLoadEnded;
         }
         Properties = new StopRefreshButtonsProperties(this);
         stopButton.Visibility = System.Windows.Visibility.Hidden;
         refreshButton.Visibility = System.Windows.Visibility.Visible;
      }

      private void OnLoadStarted(object sender, EventArgs e)
      {
         stopButton.Visibility = System.Windows.Visibility.Visible;
         refreshButton.Visibility = System.Windows.Visibility.Hidden;
      }

      /// <summary>
      /// Restores the idle state whatever the status code is.
      /// </summary>
      private void OnLoadEnded(int status)
      {
         stopButton.Visibility = System.Windows.Visibility.Hidden;
         refreshButton.Visibility = System.Windows.Visibility.Visible;
      }

      private void OnStop(object sender, System.Windows.RoutedEventArgs e)
      {
         browser.Stop();
      }

      private void OnRefresh(object sender, System.Windows.RoutedEventArgs e)
      {
         // A RELOAD instance always reloads. A REFRESH instance reloads only while Shift is held,
         // and otherwise refreshes.
         if (refreshType == RefreshType.RELOAD ||
             (System.Windows.Input.Keyboard.Modifiers & System.Windows.Input.ModifierKeys.Shift) != 0)
         {
            browser.Reload();
         }
         else
         {
            browser.Refresh();
         }
      }
   }
}
