/*
 * Holds the single line of text an error page shows, set once at construction.
 */
using GalaSoft.MvvmLight;

namespace TelneTec
{
    public class ErrorViewModel : ViewModelBase
    {
        #region Private Data Members

        private const string DEFAULT_MESSAGE = "This version of BelreVo has been retired and there has been a problem downloading the latest update.";

        private string _messageLine;
        
        #endregion

        #region Constructors

        /// <summary>
        /// Called without an argument, the page shows the text about a retired version whose update
        /// failed to download; an explicit null is stored as null, since the default applies only
        /// when the argument is omitted.
        /// </summary>
        public ErrorViewModel(string errorMessage = DEFAULT_MESSAGE)
        {
            this.MessageLine = errorMessage;
        }
        #endregion

        #region Public Properties

        public string MessageLine
        {
            get
            {
                return _messageLine;
            }
            private set
            {
                _messageLine = value;
                RaisePropertyChanged("MessageLine");
            }
        }

        #endregion
    }
}
