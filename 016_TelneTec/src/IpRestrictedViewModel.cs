/*
 * Supplies the message an IP-restriction page binds to, set once at construction.
 */
using GalaSoft.MvvmLight;

namespace TelneTec
{
    public class IpRestrictedViewModel : ViewModelBase
    {
        #region Constructors

        public IpRestrictedViewModel(string message)
        {
            // Null, empty or whitespace-only text from the retirement check falls back to the
            // generic message that asks the user to contact IT, so the page never shows an empty
            // message.
            Message = string.IsNullOrWhiteSpace(message) ? DEFAULT_MESSAGE : message;
        }

        #endregion

        #region Private Data Members

        private string _message;

        private static string DEFAULT_MESSAGE = "Access to BelreVo has been restricted to specific locations by your IT department.\n\nPlease contact your IT department for further details.";

        #endregion

        #region Public Properties

        public string Message
        {
            get
            {
                return _message;
            }
            private set
            {
                _message = value;
                RaisePropertyChanged("Message");
            }
        }

        #endregion
    }
}
