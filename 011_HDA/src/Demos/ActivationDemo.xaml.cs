/*
 * Demo page that records the time of each application Activated and Deactivated event in two
 * observable collections. Its XAML binds to these through DataContext = this.
 */
using System;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using BelreVo.Platform.ApplicationInterface;

namespace HDA.Demos
{
    public partial class ActivationDemo : Page
    {
        public ObservableCollection<DateTime> ActivationEvents { get; set; }
        public ObservableCollection<DateTime> DeactivationEvents { get; set; }

        public ActivationDemo()
        {
            DataContext = this;

            // The collections are created before InitializeComponent. The page raises no property
            // change notification, so replacing these lists later would not reach bindings that
            // already exist.
            ActivationEvents = new ObservableCollection<DateTime>();
            DeactivationEvents = new ObservableCollection<DateTime>();
            
            InitializeComponent();

            Loaded += ActivationDemo_Loaded;
        }

        private void ActivationDemo_Loaded(object sender, RoutedEventArgs e)
        {
            // The host application must be an HDAApplication, otherwise the cast throws
            // InvalidCastException.
            ComponentApplication app = (HDAApplication)WpfComponentApplication.GetApplication(this);

            // Loaded can fire more than once for the same page. Removing the handlers before
            // adding them keeps a single subscription, so each event is recorded once.
            app.Activated -= app_Activated;
            app.Deactivated -= app_Deactivated;
            app.Activated += app_Activated;
            app.Deactivated += app_Deactivated;
        }

        void app_Activated(object sender, EventArgs e)
        {
            ActivationEvents.Add(DateTime.Now);
        }

        void app_Deactivated(object sender, EventArgs e)
        {
            DeactivationEvents.Add(DateTime.Now);
        }
    }
}
