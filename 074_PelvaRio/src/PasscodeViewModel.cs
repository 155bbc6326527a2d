using System;
using System.Net;
using System.Text;
using System.Linq;
using System.Windows.Input;
using Newtonsoft.Json;
using GalaSoft.MvvmLight.Command;
using PelvaRio.Serializations;
using PelvaRio.Helpers;

namespace PelvaRio
{
    /// <summary>
    /// This view model corresponds to our view for inputing the passcode from the token.
    /// </summary>
    public class PasscodeViewModel : BaseViewModel
    {
        /// <summary>
        /// Holds the user ID passed in at construction; it is sent with every AuthenticationService
        /// call made from this view.
        /// </summary>
        private string _userID;

        private string _username;

        private string _serial;

        private string _passcode;

        private bool _authenticationFailure;

        /// <summary>
        /// True if this instance of this programs was called with "/r"
        /// The resulting behavior will be similar to this.CounterOutOfSync, except we will call a different API 
        /// to generate a new PIN after the resynchronization of the PIN and counter are complete
        /// </summary>
        private bool _resyncingKeyAndCounter;

        private int _failedAttempts;

        private readonly RelayCommand<ApplicationViewModel> _continueCommand;

        /// <summary>
        /// isResyncing selects the resync path in Continue; it defaults to false, which leads to
        /// the GetManageableUserSerials lookup instead.
        /// </summary>
        public PasscodeViewModel(string userID, bool isResyncing = false)
        {
            UserID = userID;
            AuthenticationFailure = false;
            ResyncingKeyAndCounter = isResyncing;
            // Starts at zero so NoAuthenticationFailure is true and FailedAttempts is empty until
            // the first Unauthorized response.
            _failedAttempts = 0;
            _continueCommand = new RelayCommand<ApplicationViewModel>(app => Continue(app));
        }

        public string UserID
        {
            get { return _userID; }
            set { _userID = value; base.RaisePropertyChanged("UserID"); }
        }
        /// <summary>
        /// set only by serial number view model and in response to /r
        /// </summary>
        public string Username
        {
            get { return _username; }
            set { _username = value; base.RaisePropertyChanged("Username"); }
        }
        /// <summary>
        /// Set only by serial number view model and in response to /r
        /// </summary>
        public string Serial
        {
            get { return _serial; }
            set { _serial = value; base.RaisePropertyChanged("Serial"); }
        }
        /// <summary>
        /// PIN entered by User
        /// This will be sent to AuthenticationService to be validated
        /// </summary>
        public string Passcode
        {
            get { return _passcode; }
            set
            {
                // Trims before storing, so a code of only spaces becomes empty and
                // IsContinueButtonEnabled stays false. A null value throws here.
                _passcode = value.Trim();
                RaisePropertyChanged("Passcode");
                // The enabled state is derived from the passcode, so the view has to be told to
                // re-read it on every change.
                RaisePropertyChanged("IsContinueButtonEnabled");
            }
        }
        /// <summary>
        /// True if failed validation of user name and PIN
        /// </summary>
        public bool AuthenticationFailure
        {
            get { return _authenticationFailure; }
            set
            {
                _authenticationFailure = value;
                RaisePropertyChanged("AuthenticationFailure");
                RaisePropertyChanged("NoAuthenticationFailure");
                // These derived flags depend on _failedAttempts and are refreshed here because a
                // failure always sets this property.
                RaisePropertyChanged("AuthenticationFailureFirst");
                RaisePropertyChanged("AuthenticationFailureSecond");

                // AuthenticationFailure and ShowReSyncMessages are exclusive
                RaisePropertyChanged("ShowResyncMessages");
            }
        }
        /// <summary>
        /// Controls the visibility of the error message for no failed attempts
        /// ex: should we show the error message stating that we have had 0 failed attempts?
        /// </summary>
        public bool NoAuthenticationFailure
        {
            get { return _failedAttempts == 0; }
        }
        /// <summary>
        /// Controls the visibility of the error message for the first failed attempt
        /// ex: should we show the error message stating that this is our first failed attempt?
        /// </summary>
        public bool AuthenticationFailureFirst
        {
            get { return _failedAttempts == 1; }
        }
        /// <summary>
        /// Controls the visibility of the error message for the second failed attempt
        /// ex: should we show the error message stating that this is our second failed attempt?
        /// </summary>
        public bool AuthenticationFailureSecond
        {
            get { return _failedAttempts == 2; }
        }
        /// <summary>
        /// Message describing the number of failed attempts made by the current user
        /// </summary>
        public string FailedAttempts
        {
            get
            {
                // Zero or fewer attempts gives an empty string. Any count other than 2 or 3 reads
                // "first", so 1 reads "first" and 4 would too.
                if (_failedAttempts > 0)
                {
                    string failDescription = "first";
                    if (this._failedAttempts == 2)
                    {
                        failDescription = "second";
                    }
                    else if (this._failedAttempts == 3)
                    {
                        failDescription = "third";
                    }
                    return "Invalid verification code — " + failDescription + " attempt.";
                }
                return string.Empty;
            }
        }
        /// <summary>
        /// Whether or not this instance of this programs was called with the "/r" parameter
        /// The resulting behavior will be similar to this.CounterOutOfSync, except we will call a different API 
        /// to generate a new PIN after the resynchronization of the PIN and counter are complete
        /// </summary>
        public bool ResyncingKeyAndCounter
        {
            get 
            { 
                return this._resyncingKeyAndCounter; 
            }
            set 
            { 
                _resyncingKeyAndCounter = value;
                RaisePropertyChanged("ShowResyncMessages");
                RaisePropertyChanged("NotResyncing");
            }
        }
        /// <summary>
        /// True when we are not intetionally trying to resync the device's key and counter with our servers
        /// False when /r was passed in to this instance of this program 
        /// and we are intentially trying to resynch our device's key and counter with our servers
        /// </summary>
        public bool NotResyncing
        {
            get
            {
                return !_resyncingKeyAndCounter;
            }
        }
        /// <summary>
        /// This field determines if we should show the header and footer messages for the resync user flow
        /// </summary>
        public bool ShowResyncMessages
        {
            get
            {
                // Equivalent to _resyncingKeyAndCounter && !_authenticationFailure: resync text
                // shows only while resyncing and before any failure.
                return !(_authenticationFailure || !_resyncingKeyAndCounter);
            }
        }

        public bool IsContinueButtonEnabled
        {
            get { return !String.IsNullOrEmpty(_passcode); }
        }

        public ICommand ContinueCommand
        {
            get { return _continueCommand; }
        }

        /// <summary>
        /// This function is called when the continue button is pressed
        /// It will either start the updating of the device's key and counter information via
        /// an AuthenticationService call, or generate a new PIN via an AuthenticationService call
        /// 
        /// This behavior will also depend on the application's mode of execution, which is stored
        /// in a bool called IsResyncing.
        /// If this program was called with the "/r" parameter, we are in the middle of the QA Resync user flow, 
        /// and would like to call the UpdateCounter() function. Otherwise, we will proceed normally and call the
        /// GetManageableUserSerials endpoint on the authentication service
        /// </summary>
        /// <param name="app">the application view model, which contains the current execution mode and the 
        /// view that will be shown to the user once this one is completed</param>
        private void Continue(ApplicationViewModel app)
        {
            // Guards against the command firing with no passcode even though the button should
            // already be disabled.
            if (String.IsNullOrEmpty(Passcode))
            {
                return;
            }

            if (this._resyncingKeyAndCounter)
            {
                // In resync mode the username and serial come from values stored by the
                // application and never from a server lookup.
                _username = app.StoredUsername;
                _serial = app.StoredSerial;
                // Passes true so UpdateCounter calls ResyncKeyCounter rather than
                // GenerateKeyCounter.
                this.UpdateCounter(app, this._resyncingKeyAndCounter);
            } 
            else
            {
                // this string builder holds the body of the response from an AuthenticationService endpoint
                StringBuilder bodyContentString = new StringBuilder(500000);

                // call the endpoint and set the status to the status code it provides.
                // cache the body of the response in the stringbuilder
                HttpStatusCode status = app.AuthServiceCaller.GetManageableUserSerials(UserID, Passcode, bodyContentString, 500000);
                // Only OK and Unauthorized stay on this flow; any other status replaces the
                // current view with an error view.
                switch (status)
                {
                    case HttpStatusCode.OK:
                        this.HandleSuccessfulSerialRequest(app, bodyContentString.ToString());
                        break;
                    case HttpStatusCode.Unauthorized:
                        HandleUnauthorizedRequest(app);
                        break;
                    default:
                        app.CurrentViewModel = ErrorViewModel.GenerateErrorView(status);
                        break;
                }
            }
        }
        /// <summary>
        /// This function will send an AuthenticationService request to either Generate or Resync the information of this user's device.
        /// The server-side behavior that results from a successful result from this endpoint is to synchronize the key and counter in 
        /// for the device with the specified serial value for this user in the server's database. 
        /// 
        /// Future authenication attempts for this device will attempt to use the key and counter stored in our database and the PIN that
        /// will be generated using that information and this counter's value. If a user is unhappy with the PIN that was generated, they
        /// can log in to their account and generate a new Key and counter via their "User Preferences"/"Manage Identies" section,
        /// at which time they must resync their device by calling this function again after modifying the /r parameter to /r <serial number>/r<passcode>/gc
        /// </summary>
        /// <param name="app">the cuyrrent appliation </param>
        /// <param name="isResyncing">whether or not to call the keyresync or generatekey endpoint on AuthenticationService</param>
        private void UpdateCounter(ApplicationViewModel app, bool isResyncing = false)
        {
            // Repeats the empty check because this is also reached from
            // HandleSuccessfulSerialRequest.
            if (String.IsNullOrEmpty(this.Passcode))
            {
                return;
            }
            HttpStatusCode status;
            if (isResyncing)
            {
                status = app.AuthServiceCaller.ResyncKeyCounter(this.UserID, this._username, this._serial, this.Passcode);
            }
            else
            {
                status = app.AuthServiceCaller.GenerateKeyCounter(this.UserID, this._username, this._serial, this.Passcode);
            }
            switch (status)
            {
                case HttpStatusCode.OK:
                    // cache username, serial number in AppData and set the dialog result to true, indicating success
                    app.AuthServiceCaller.SaveAdvancedCredentials(this._username, this._serial);
                    app.DialogResult = true;
                    break;
                case HttpStatusCode.Unauthorized:
                    HandleUnauthorizedRequest(app);
                    break;
                case HttpStatusCode.Forbidden:
                    app.CurrentViewModel = new ErrorViewModel(true, ErrorViewModel.ErrorID.Forbidden);
                    break;
                case HttpStatusCode.Conflict:
                    app.CurrentViewModel = new ErrorViewModel(true, ErrorViewModel.ErrorID.DeviceLimitReached);
                    break;
                case HttpStatusCode.NotFound:
                    app.CurrentViewModel = new ErrorViewModel(true, ErrorViewModel.ErrorID.DeviceNotFound);
                    break;
                default:
                    app.CurrentViewModel = ErrorViewModel.GenerateErrorView(status);
                    break;
            }
        }
        /// <summary>
        /// This function counts the number of serial numbers that this user has, discounting the "-L" and "-H" suffixes that signify
        /// long and short PIN lengths
        /// </summary>
        /// <param name="userInfo">the users and serial numbers associated with the UserID that we have entered for our GetManageableUserSerials request</param>
        /// <returns>the number of serial numbers of this user, not including "-L" or "-H" suffixes</returns>
        private int CountSerialNumbers(OtpUserInfo userInfo)
        {
            // Every serial key counts once across all users, except keys ending in "L" or "H",
            // which mark PIN-length variants. For example, keys A1, A1-L and A1-H count as 1.
            return userInfo.UserMap.Values
                .SelectMany(user => user.SerialMap.Keys)
                .Where(serial => !serial.EndsWith("L") && !serial.EndsWith("H"))
                .Count();
        }
        /// <summary>
        /// Deserializes the JSON result from the /GetManageableUserSerials endpoint on the Authentication Service, and determines
        /// which view to display to the current user
        /// 
        /// This function also performs steps for setting key aspects of the state of the application, including the username and serial number of the user
        /// </summary>
        /// <param name="app">the current Application view model, whose CurrentViewModel field is set to the view that we want to show after this function</param>
        /// <param name="data">the information a JSON-serialized object containing the information regarding the user, serial numbers, user device devices, and device limits</param>
        private void HandleSuccessfulSerialRequest(ApplicationViewModel app, string data)
        {
            // deserialize the information 

            OtpUserInfo userInfo = new OtpUserInfo();
            try
            {
                // A null or empty body makes DeserializeObject return null, which is not caught
                // here and fails later in CountSerialNumbers.
                userInfo = JsonConvert.DeserializeObject<OtpUserInfo>(data);
            }
            catch (Exception e)
            {
                // Something has gone wrong in the serialization 
                app.CurrentViewModel = new ErrorViewModel(true, ErrorViewModel.ErrorID.UnexpectedError);
                return;
            }
            // Count the serial numbers

            int numberOfSerials = this.CountSerialNumbers(userInfo);

            // If we have 0 serial numbers, we don't have anything to do, and should inform the user

            if (numberOfSerials == 0)
            {
                app.CurrentViewModel = new ErrorViewModel(true, "No account information found.");
            }
            // If we a single serial number, then load that serial number's associated user as our current user, 
            // set UserID and DeviceID, and current view to the UpdateCounter

            else if (numberOfSerials == 1)
            {
                // This takes the first user and that user's first serial key, which need not be
                // the one counted. If the first key ends in "L" or "H", that suffixed key is the
                // one used.
                _username = userInfo.UserMap.First().Key;
                _serial = userInfo.UserMap.First().Value.SerialMap.First().Key;
                int deviceCount = userInfo.UserMap[this._username].SerialMap[this._serial].DeviceMap.Count;
                // A missing device limit is treated as unlimited, so the limit screen is never
                // shown for it.
                int deviceLimit = userInfo.UserMap[_username].SerialMap[this._serial].DeviceLimit ?? int.MaxValue;
                // Reaching the limit exactly already blocks the request. For example, 3 devices
                // against a limit of 3 opens DeviceLimitViewModel instead of generating a key.
                if (deviceCount >= deviceLimit)
                {
                    app.CurrentViewModel = new DeviceLimitViewModel(_username, _serial, UserID, Passcode, userInfo);
                }
                else
                {
                    // Called without isResyncing, so a new key and counter are generated rather
                    // than resynced.
                    UpdateCounter(app);
                }
            }
            // Otherwise, let the user select their serial number from the subsequent view
            else
            {
                app.CurrentViewModel = new SerialNumbersViewModel(UserID, Passcode, userInfo);
            }
        }
        private void HandleUnauthorizedRequest(ApplicationViewModel app)
        {
            // Counts only Unauthorized responses. Other error statuses leave the count unchanged.
            _failedAttempts += 1;
            
            // this will force the user to request a new PIN since the old one is no longer valid
            _passcode = string.Empty;

            // 3 max attempts
            if (_failedAttempts == 3)
            {
                // bubble up our maximum failed attempts error
                app.CurrentViewModel = new ErrorViewModel(true, "An invalid verification code has been entered on the third attempt.");
            }
            else
            {
                AuthenticationFailure = true;

                // let the view refresh the failed attempts message
                RaisePropertyChanged("FailedAttempts");
            }
        }
    }
}
