/*
 * Shows every user and serial pair from OtpUserInfo as a checkable list, with a text query that
 * filters the WPF default view and a single-selection rule kept through the items' IsChecked
 * changes. Continue then takes one of three paths for the selected pair: it generates a new key
 * counter while the serial is under its device limit, otherwise resyncs an existing device chosen
 * by friendly name or by lack of one, and when neither exists opens DeviceLimitViewModel with the
 * same credentials and user info. The selection lives in _selectedAccount, which the item handler
 * and the Query setter both update, and IsContinueButtonEnabled follows it.
 */
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;

using PelvaRio.Serializations;
using PelvaRio.ViewModels;

namespace PelvaRio
{
    public class SerialNumbersViewModel : BaseViewModel
    {
        public ObservableCollection<UserSerial> Accounts { get; set; } = new ObservableCollection<UserSerial>();

        // When true, there were results when the query was last processed
        private bool _foundQueryMatches = true;
        private bool _isContinueButtonEnabled;

        private readonly string _userID;
        private readonly string _passcode;
        private string _query;

        private UserSerial _selectedAccount;

        private readonly OtpUserInfo _userInfo;

        private readonly RelayCommand<ApplicationViewModel> _continueCommand;

        public SerialNumbersViewModel(string userID, string passcode, OtpUserInfo userInfo)
        {
            this._userInfo = userInfo;
            this._userID = userID;
            this._passcode = passcode;
            this._continueCommand = new RelayCommand<ApplicationViewModel>(app => {this.Continue(app); });
            // GetDefaultView returns the same view for Accounts each time, so this filter
            // persists; it is set before the list is populated.
            this.AccountView.Filter = item => Filter(item as UserSerial);
            
            this.PopulateAccountList(userInfo);
        }
        public ICollectionView AccountView => CollectionViewSource.GetDefaultView(this.Accounts);

        public bool IsContinueButtonEnabled
        {
            get
            {
                return _isContinueButtonEnabled;
            }
            set
            {
                _isContinueButtonEnabled = value;
                RaisePropertyChanged("IsContinueButtonEnabled");
            }
        }
        public bool FoundQueryMatches
        {
            get
            {
                return _foundQueryMatches;
            }
            set
            {
                _foundQueryMatches = value;
                RaisePropertyChanged("FoundQueryMatches");
            }
        }
        public string Query
        {
            get
            {
                return _query;
            }
            set
            {
                _query = value;
                RaisePropertyChanged("Query");
                this.AccountView.Refresh();
                // Counts the items that survived the refreshed filter.
                this.FoundQueryMatches = this.AccountView.Cast<object>().Count() > 0;

                // If the selected element is filtered out with the search, unselect it so that it doesn't get submitted
                if (_selectedAccount != null  &&  !this.AccountView.Contains(_selectedAccount))
                {
                    _selectedAccount.IsChecked = false;
                    _selectedAccount = null;
                    this.IsContinueButtonEnabled = false;
                }
            }
        }

        public ICommand ContinueCommand
        {
            get
            {
                return _continueCommand;
            }
        }

        private bool Filter(UserSerial userSerial)
        {
            // A null query keeps every pair; otherwise the query must appear, ignoring case, in
            // the serial or the username, and an empty query matches all.
            return this.Query == null || userSerial.Serial.IndexOf(this.Query, System.StringComparison.OrdinalIgnoreCase) >= 0 || userSerial.Username.IndexOf(this.Query, System.StringComparison.OrdinalIgnoreCase) >= 0;
        }
        private IOrderedEnumerable<UserSerial> ParsePasscodeResponse(OtpUserInfo userInfo)
        {
            // Flattens each user's serial keys into UserSerial entries, skips serials ending in L
            // or H, and orders the result by username; e.g. serials X1 and X1L under one user
            // yield only X1.
            return (from user in userInfo.UserMap from serial in user.Value.SerialMap.Keys select new {user, serial} into account where !account.serial.EndsWith("L") && !account.serial.EndsWith("H") select new UserSerial(account.user.Key, account.serial)).OrderBy(entry => entry.Username);
        }

        private void Continue(ApplicationViewModel app)
        {
            // Only called if a serial number and domain is selected
            if (this._selectedAccount == null)
            {
                return;
            }

            string username = this._selectedAccount.Username;
            string serial = this._selectedAccount.Serial;

            int deviceCount = this._userInfo.UserMap[username].SerialMap[serial].DeviceMap.Count;
            // With no limit the bound is int.MaxValue, so any count passes and a new counter is
            // generated; e.g. 3 devices against a limit of 5 also generate.
            int deviceLimit = this._userInfo.UserMap[username].SerialMap[serial].DeviceLimit.GetValueOrDefault(int.MaxValue);
            if (deviceCount < deviceLimit)
            {
                Utils.GenerateKeyCounter(app, this._userID, username, serial, this._passcode);
                return;
            }

            string currentDeviceName = app.AuthServiceCaller.GetFriendlyDeviceName();
            // Devices whose friendly name equals this machine's are ordered by LastLoginDate
            // ascending, so First picks the one with the earliest last login.
            var friendlyMatch = this._userInfo.UserMap[username].SerialMap[serial].DeviceMap.Where(IdAndDevice => IdAndDevice.Value.FriendlyName == currentDeviceName).OrderBy(IdAndDevice => IdAndDevice.Value.LastLoginDate);
            if(friendlyMatch.Any())
            {
                string keyID = friendlyMatch.First().Key;
                Utils.ResyncKeyCounter(app, keyID, this._userID, username, serial, this._passcode);
                return;
            }

            // The next fallback is devices with no friendly name, again taking the earliest last
            // login.
            var anyMatch = this._userInfo.UserMap[username].SerialMap[serial].DeviceMap.Where(IdAndDevice => string.IsNullOrEmpty(IdAndDevice.Value.FriendlyName)).OrderBy(IdAndDevice => IdAndDevice.Value.LastLoginDate);
            if (anyMatch.Any())
            {
                string keyID = anyMatch.First().Key;
                Utils.ResyncKeyCounter(app, keyID, this._userID, username, serial, this._passcode);
                return;
            }

            // Reached when the count has reached the limit and neither lookup found a device, so
            // the user picks which existing device to resync.
            app.CurrentViewModel = new DeviceLimitViewModel(username, serial, this._userID, this._passcode, this._userInfo);
            return;
        }

        private void PopulateAccountList(OtpUserInfo userInfo)
        {
            var userSerialCollection = this.ParsePasscodeResponse(userInfo);

            this.ClearUserSerials();
            foreach (var userSerial in userSerialCollection)
            {
                // Each entry is subscribed so checkbox changes drive the selection;
                // ClearUserSerials unsubscribes them before clearing.
                userSerial.PropertyChanged += this.UserSerialElementOnPropertyChanged;
                this.Accounts.Add(userSerial);
            }
        }

        private void ClearUserSerials()
        {
            foreach (var serialElement in this.Accounts)
            {
                serialElement.PropertyChanged -= this.UserSerialElementOnPropertyChanged;
            }
            this.Accounts.Clear();
        }
        private void UserSerialElementOnPropertyChanged(object sender, PropertyChangedEventArgs propertyChangeEvent)
        {
            if (!(sender is UserSerial selection))
            {
                return;
            }

            if (propertyChangeEvent.PropertyName == "IsChecked" && selection.IsChecked)
            {
                // Set before the others are unchecked, so the re-entrant calls for those unchecks
                // see a sender other than _selectedAccount and leave it alone.
                this._selectedAccount = selection;

                // Disable other checked items
                foreach (var account in this.Accounts.Where(account => account != selection))
                {
                    account.IsChecked = false;
                }
            }
            else if (propertyChangeEvent.PropertyName == "IsChecked" && selection == this._selectedAccount)
            {
                this._selectedAccount = null;
            }
            // Unchecking the selected account clears the selection, so Continue is disabled.
            this.IsContinueButtonEnabled = this._selectedAccount != null;
        }
    }
}
