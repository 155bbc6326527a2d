using System.Net;
using System.Windows.Input;
using System.Security;
using GalaSoft.MvvmLight.Command;
using PelvaRio.Helpers;

namespace PelvaRio
{
    /// <summary>
    /// The view model corresponds to our view for inputting the username and password
    /// for the proxy using DD authentication.
    /// </summary>
    public partial class WebProxyViewModel : BaseViewModel
    {
        public bool IsContinueButtonEnabled
        {
            // A password counts as present only when non-null and of positive length. An empty
            // SecureString keeps the button disabled.
            get { return !string.IsNullOrEmpty(_proxyUserName) && (_proxyPassword != null && _proxyPassword.Length > 0); }
        }

        /// <summary>
        /// Marks the constructor that only asks for proxy credentials.
        /// </summary>
        public struct PromptForCredentialsOnly { }

        #region Properties

        private string _proxyUserName;
        public string ProxyUserName
        {
            get { return _proxyUserName; }
            set
            {
                // Null throws here. Spaces are removed so that a whitespace-only name counts as
                // empty.
                _proxyUserName = value.Trim();
                RaisePropertyChanged("ProxyUserName");
                RaisePropertyChanged("IsContinueButtonEnabled");
            }
        }

        private SecureString _proxyPassword;
        public SecureString ProxyPassword
        {
            get { return _proxyPassword; }
            set
            {
                _proxyPassword = value;
                RaisePropertyChanged("ProxyPassword");
                RaisePropertyChanged("IsContinueButtonEnabled");
            }
        }

        private string _userID;

        private bool _authenticationFailure;
        public bool AuthenticationFailure
        {
            get { return _authenticationFailure; }
            set
            {
                _authenticationFailure = value;
                RaisePropertyChanged("AuthenticationFailure");
            }
        }
        /// <summary>
        /// Number of failed attempts made by the current user
        /// </summary>
        private int _failedAttempts;
        public string FailedAttempts
        {
            // Reads straight from the counter; the setter does nothing, so changes are announced
            // by raising "FailedAttempts" by hand.
            get { return "Failed login attempt: " + _failedAttempts.ToString(); }
            set
            {
                return;
            }
        }

        private bool _passwordError;
        public bool PasswordError
        {
            get { return _passwordError; }
            set
            {
                _passwordError = value;
                RaisePropertyChanged("PasswordError");
            }
        }

        private readonly RelayCommand<ApplicationViewModel> _continueCommand;
        public ICommand ContinueCommand
        {
            get { return _continueCommand; }
        }

        #endregion

        private WebProxyViewModel(bool authenticationFailure)
        {
            AuthenticationFailure = authenticationFailure;

            // Opening after a known failure starts the count at 1 so the first message shown reads
            // "Failed login attempt: 1".
            _failedAttempts = authenticationFailure ? 1 : 0;
            PasswordError = false;

            _continueCommand = new RelayCommand<ApplicationViewModel>(app => Continue_PasscodeViewModel(app));
        }


        /// <summary>
        /// Initializes a WebProxyViewModel used for asking the user for proxy credentials if
        ///   the proxyUserCredentialSource is not set to CredentialManager. 
        /// </summary>
        /// <param name="unused">Dummy param to differentiate between the two constructors.</param>
        public WebProxyViewModel(PromptForCredentialsOnly unused)
        {
            // This path only collects credentials, so no user ID is set and the reset option stays
            // off.
            IsResetButtonEnabled = false;
            _continueCommand = new RelayCommand<ApplicationViewModel>(viewModel => Continue_ProxyCredentialsOnly(viewModel));
        }

        /// <summary>
        /// Creates a view model that asks for proxy credentials for the given userID
        /// </summary>
        /// <param name="userID">The user ID.</param>
        public static WebProxyViewModel GetProxyModelForUserID(string userID, bool authenticationFailure)
        {
            return new WebProxyViewModel(authenticationFailure) { _userID = userID };
        }

        /// <summary>
        /// Checks if given proxy credentials are valid, and if so, saves them.
        /// </summary>
        /// <param name="viewModel">The application view model.</param>
        private void Continue_ProxyCredentialsOnly(ApplicationViewModel viewModel)
        {
            IsResetButtonEnabled = false;
            // The proxy password is turned into a plain string because both the check and the save
            // take a string.
            string passwordString = PasswordHelper.ConvertToUnsecureString(_proxyPassword);

            bool authenticationFailed = false;

            // The check reports through the ref flag, which stays false unless the call sets it.
            viewModel.AuthServiceCaller.CheckWebProxyAuthentication(ref authenticationFailed, _proxyUserName, passwordString);

            AuthenticationFailure = authenticationFailed;
            if (authenticationFailed)
            {
                _failedAttempts++;
                RaisePropertyChanged("FailedAttempts");
            }

            // After the check 
            if (!AuthenticationFailure)
            {
                // Saves Window's user & AD (private user and password)
                viewModel.AuthServiceCaller.SaveProxyCrendentials(_proxyUserName, passwordString);
                // Exit this dialog without connection & show identity authentication dialog
                viewModel.DialogResult = true;
            }
        }

        /// <summary>
        /// Called when this view's "continue" button is clicked.
        /// Either initializes the PasscodeViewModel screen or returns an error status.
        /// </summary>
        /// <param name="app">The application view model.</param>
        private void Continue_PasscodeViewModel(ApplicationViewModel app)
        {
            // If we don't have both a proxy username and password, go back to proxy screen
            if (IsError())
            {
                return;
            }

            // calls an endpoint /rest/GetPasscodeForUserID that will decide whether or 
            // not we actually need this user's proxy credentials before we go
            // forward with authenticating them

            HttpStatusCode status = app.AuthServiceCaller.GeneratePasscodeForUserId(_userID, ProxyUserName, ProxyPassword);

            switch (status)
            {
                // in this case, the request succeeded AND the proxy authentication succeeded
                case HttpStatusCode.Accepted:
                    app.CurrentViewModel = new PasscodeViewModel(_userID, app.IsResyncing);
                    break;

                // in  this case, the request succeeded and the proxy authentication succeeded, but the user
                // used the wrong user id
                case HttpStatusCode.Unauthorized:
                    app.CurrentViewModel = new ErrorViewModel(true, ErrorViewModel.ErrorID.UnexpectedError);
                    break;
                
                // this represents a proxy authentication failure
                case HttpStatusCode.ProxyAuthenticationRequired:
                    // On a proxy rejection the screen stays open with the count raised so the user
                    // can retry.
                    AuthenticationFailure = true;

                    _failedAttempts++;
                    RaisePropertyChanged("FailedAttempts");
                    break;

                // in this case the request fails, or we experience some unexpected scenario, so an 
                // error will bubble up that is specific to that scenario
                default:
                    app.CurrentViewModel = ErrorViewModel.GenerateErrorView(status);
                    break;
            }
        }

        // Checks if the proxy username and password are valid and sets a flag
        private bool IsError()
        {
            // This also updates PasswordError so the view can flag the password box; a null or
            // empty password counts as an error.
            PasswordError = (ProxyPassword == null || ProxyPassword.Length == 0);

            return string.IsNullOrEmpty(ProxyUserName) || PasswordError;
        }
    }
}
