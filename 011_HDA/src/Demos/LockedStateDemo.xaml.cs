/*
 * Shows an application's state entries and its Foo and Bar values on a page. When the page loads,
 * it looks up the hosting application and gives the page a LockedStateViewModel over it. The view
 * model turns the application's State into name/value rows and rebuilds them whenever the
 * application raises PropertyChanged. Foo and Bar read and write straight through to the
 * application.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using BelreVo.Platform.ApplicationInterface;
using BelreVo.Platform.Dialogs;

namespace HDA.Demos
{
    /// <summary>
    /// Interaction logic for LockedStateDemo.xaml
    /// </summary>
    public partial class LockedStateDemo : Page
    {
        public LockedStateDemo()
        {
            this.InitializeComponent();
            this.Loaded += OnLockedStateDemoLoaded;
        }

        private void OnLockedStateDemoLoaded(object sender, RoutedEventArgs e)
        {
            // When no application is returned, the page is left without a data context.
            var wpfComponentApplication = WpfComponentApplication.GetApplication(this);
            if (wpfComponentApplication != null)
                ((LockedStateDemo)sender).DataContext = new LockedStateViewModel((HDAApplication)wpfComponentApplication);
        }
    }

    public class LockedStateViewModel : INotifyPropertyChanged
    {
        private readonly HDAApplication _application;

        private IEnumerable<AppState> _state;
        public IEnumerable<AppState> State
        {
            get { return _state; }
            set
            {
                _state = value;
                OnPropertyChanged("State");
            }
        }

        public string Foo
        {
            get { return _application.Foo; }
            set
            {
                _application.Foo = value;
                OnPropertyChanged("Foo");
            }
        }

        public string Bar
        {
            get { return _application.Bar; }
            set
            {
                _application.Bar = value;
                OnPropertyChanged("Bar");
            }
        }

        public HDAApplication Application
        {
            get { return _application; }
        }

        public LockedStateViewModel(HDAApplication application)
        {
            _application = application;
            // This is a deferred LINQ query, so each enumeration reads the application's current
            // State and creates new AppState items, converting each value with ToString.
            State = application.State.Select(s => new AppState {Name = s.Key, Value = s.Value.ToString()});
            application.PropertyChanged += OnAppStateChanged;
        }

        private void OnAppStateChanged(object sender, PropertyChangedEventArgs e)
        {
            var application = (HDAApplication) sender;
            // Any property change on the application, whatever its name, replaces State and raises
            // its notification so bound lists read it again.
            State = application.State.Select(s => new AppState {Name = s.Key, Value = s.Value.ToString()});
        }

        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void OnPropertyChanged(string propertyName)
        {
            var handler = PropertyChanged;
            if (handler != null) handler(this, new PropertyChangedEventArgs(propertyName));
        }
    }

    /// <summary>
    /// Row for one state entry, holding its key and the value's string form.
    /// </summary>
    public class AppState
    {
        public string Name { get; set; }

        public string Value { get; set; }
    }
}
