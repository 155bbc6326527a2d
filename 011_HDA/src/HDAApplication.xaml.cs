/*
 * Application class that builds the demo catalogue: it creates a repository, registers every demo
 * into it, and wraps it in the AllDemosViewModel exposed as ViewModel. It also has two string
 * properties, Foo and Bar, tagged with ApplicationState flags, whose setters raise change
 * notification.
 */
using System.Windows;
using BelreVo.Platform.ApplicationInterface;
using log4net;
using HDA.Demos;

namespace HDA
{
    public partial class HDAApplication : WpfComponentApplication
    {
        private static readonly ILog Log = LogManager.GetLogger(typeof(HDAApplication));

        private string _foo;
        private string _bar;

        [ApplicationState(IsMutable = true, IsPersistent = true)]
        public string Foo
        {
            get
            {
                return _foo;
            }
            set
            {
                _foo = value;
                OnPropertyChanged(nameof(Foo));
            }
        }

        [ApplicationState(IsMutable = false, IsPersistent = true)]
        public string Bar
        {
            get
            {
                return _bar;
            }
            set
            {
                _bar = value;
                OnPropertyChanged(nameof(Bar));
            }
        }

        public AllDemosViewModel ViewModel { get; set; }

        protected override void OnLocked()
        {

        }

        public HDAApplication()
        {
            // The view model is built before InitializeComponent, so it already exists, with its
            // first demo loaded, when the markup is read.
            DemoRepository dr = new DemoRepository();
            DemoRegistrar.RegisterDemos(dr);
            ViewModel = new AllDemosViewModel(dr);

            InitializeComponent(); // needed to read WPF markup from XAML
        }
    }
}
