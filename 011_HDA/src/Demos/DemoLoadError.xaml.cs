/*
 * Page that shows an error message held in ErrorText. It is its own data context, so bindings in
 * its markup read ErrorText and refresh whenever the setter raises PropertyChanged.
 */
using System.ComponentModel;
using System.Windows.Controls;

namespace HDA.Demos
{
    /// <summary>
    /// Interaction logic for DemoLoadError.xaml
    /// </summary>
    public partial class DemoLoadError : Page, INotifyPropertyChanged
    {
        private string mErrorText;
        public string ErrorText
        {
            get
            {
                return this.mErrorText;
            }

            set
            {
                this.mErrorText = value;
                this.OnPropertyChanged("ErrorText");
            }
        }

        public DemoLoadError()
        {
            // Starts as empty rather than null, so a binding shows blank text before any error is
            // assigned.
            this.mErrorText = string.Empty;
            this.InitializeComponent();
            this.DataContext = this;
        }

        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void OnPropertyChanged(string propertyName)
        {
            var handler = PropertyChanged;
            if (handler != null) handler(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
