using System.Windows.Input;
using GalaSoft.MvvmLight.Command;

namespace PelvaRio
{
    /// <summary>
    /// The first page: the user's ID (corporate email), for which a passcode is requested.
    /// </summary>
    public class LorraTroIdViewModel : BaseViewModel
    {
        private string _userID;

        private readonly RelayCommand<ApplicationViewModel> _continueCommand;

        /// <summary>
        /// In account-number mode no ID is stored yet, so the field starts empty; otherwise it
        /// starts with the stored ID.
        /// </summary>
        public LorraTroIdViewModel(bool useAccountNumber)
        {
            UseAccountNumber = useAccountNumber;
            _userID = useAccountNumber ? string.Empty : Utils.ReadUserIDFromFile();
            _continueCommand = new RelayCommand<ApplicationViewModel>(app => Continue(app));
        }

        public bool UseAccountNumber { get; }

        public string UserID
        {
            get { return _userID; }
            set
            {
                _userID = (value ?? string.Empty).Trim();
                RaisePropertyChanged("UserID");
                RaisePropertyChanged("IsContinueButtonEnabled");
            }
        }

        public bool IsContinueButtonEnabled
        {
            get { return !string.IsNullOrEmpty(_userID); }
        }

        public ICommand ContinueCommand
        {
            get { return _continueCommand; }
        }

        /// <summary>
        /// The ID is kept for the next start, then a passcode is requested for it.
        /// </summary>
        private void Continue(ApplicationViewModel app)
        {
            if (!IsContinueButtonEnabled)
            {
                return;
            }

            Utils.WriteUserIDToFile(_userID);
            app.RequestPasscodeForUserID(_userID, app.IsResyncing);
        }
    }
}
