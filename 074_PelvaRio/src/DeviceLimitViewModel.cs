/*
 * Lists the devices registered under one user and serial, lets the user pick exactly one through
 * the items' IsChecked flags, and resyncs the key counter for the picked device when Continue
 * runs. The list is built once in the constructor from OtpUserInfo and capped at DeviceLimit most
 * recently used devices. A text query filters the WPF default view of that list, and changing the
 * query can drop a selection that is no longer visible. The selection lives in _selectedDevice,
 * which both the item change handler and the Query setter update, and IsContinueButtonEnabled
 * follows it.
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
using Device = PelvaRio.ViewModels.Device;

namespace PelvaRio
{
    public class DeviceLimitViewModel : BaseViewModel
    {
        public ObservableCollection<Device> Devices { get; set; } = new ObservableCollection<Device>();

        // When true, there were results when the query was last processed
        private bool _foundQueryMatches = true;
        private bool _isContinueButtonEnabled;

        private readonly string _userID;
        private readonly string _passcode;
        private readonly string _username;
        private readonly string _serial;
        private string _query;
        private int _deviceLimit;

        private Device _selectedDevice;

        private readonly RelayCommand<ApplicationViewModel> _continueCommand;

        public DeviceLimitViewModel(string username, string serial, string userID, string passcode, OtpUserInfo userInfo)
        {
            this._username = username;
            this._serial = serial;
            this._userID = userID;
            this._passcode = passcode;
            // Set before the list is populated; GetDefaultView returns the same view for the same
            // collection, so this filter stays in force for DeviceView.
            this.DeviceView.Filter = item => Filter(item as Device);
            this.PopulateDeviceList(userInfo);
            this._continueCommand = new RelayCommand<ApplicationViewModel>(app => { this.Continue(app); });
        }

        public ICollectionView DeviceView => CollectionViewSource.GetDefaultView(this.Devices);

        public int DeviceLimit
        {
            get
            {
                return _deviceLimit;
            }
            set
            {
                _deviceLimit = value;
                RaisePropertyChanged("DeviceLimit");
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
                this.DeviceView.Refresh();
                // Counts the items that passed the filter after the refresh, so an empty result
                // can be shown.
                this.FoundQueryMatches = this.DeviceView.Cast<object>().Count() > 0;

                // If the selected element is filtered out with the search, unselect it so that it doesn't get submitted
                if (_selectedDevice != null && !this.DeviceView.Contains(_selectedDevice))
                {
                    _selectedDevice.IsChecked = false;
                    _selectedDevice = null;
                    this.IsContinueButtonEnabled = false;
                }
            }
        }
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
        public ICommand ContinueCommand
        {
            get
            {
                return _continueCommand;
            }
        }

        private bool Filter(Device device)
        {
            // A null query shows every device; otherwise the query must appear, ignoring case, in
            // the name, Windows username or last-use text, and an empty query matches all because
            // IndexOf of an empty string returns 0.
            return this.Query == null || device.DeviceName.IndexOf(this.Query, System.StringComparison.OrdinalIgnoreCase) >= 0 || device.WindowsUsername.IndexOf(this.Query, System.StringComparison.OrdinalIgnoreCase) >= 0 || device.LastUseDate.IndexOf(this.Query, System.StringComparison.OrdinalIgnoreCase) >= 0;
        }
        private void Continue(ApplicationViewModel app)
        {
            if(_selectedDevice == null)
            {
                return;
            }

            // Resyncs with the selected device's ID together with the credentials and user and
            // serial given to the constructor.
            Utils.ResyncKeyCounter(app, this._selectedDevice.ID, this._userID, this._username, this._serial, this._passcode);
          
            return;
        }

        private void PopulateDeviceList(OtpUserInfo userInfo)
        {
            Serial serial = userInfo.UserMap[this._username].SerialMap[this._serial];
            // A missing limit defaults to 16; e.g. with 20 devices and no limit, only the 16 with
            // the latest LastLoginDate are listed.
            this.DeviceLimit = userInfo.UserMap[this._username].SerialMap[this._serial].DeviceLimit.GetValueOrDefault(16);
            var devices = serial.DeviceMap.OrderByDescending(pair => pair.Value.LastLoginDate).Take(this.DeviceLimit);
            // Unhooks handlers from any earlier items before the new ones are added.
            this.ClearDeviceList();

            foreach (var device in devices)
            {
                var deviceElement = new Device(device.Key, device.Value);
                // Subscribing each item lets a checkbox change drive the single selection;
                // ClearDeviceList removes this subscription.
                deviceElement.PropertyChanged += this.DeviceElementOnPropertyChanged;
                this.Devices.Add(deviceElement);
            }
        }
        private void ClearDeviceList()
        {
            foreach (var deviceElement in this.Devices)
            {
                deviceElement.PropertyChanged -= this.DeviceElementOnPropertyChanged;
            }
            this.Devices.Clear();
        }
        private void DeviceElementOnPropertyChanged(object sender, PropertyChangedEventArgs propertyChangeEvent)
        {
            if (!(sender is Device selection))
            {
                return;
            }

            if (propertyChangeEvent.PropertyName == "IsChecked" && selection.IsChecked)
            {
                // Recorded before the others are unchecked; each of those unchecks re-enters this
                // handler with IsChecked false, which leaves the selection unchanged.
                this._selectedDevice = selection;

                // Disable other checked items
                foreach (var device in this.Devices.Where(device => device != selection))
                {
                    device.IsChecked = false;
                }
            }
            // Only a check changes _selectedDevice here; unchecking an item leaves it as it was,
            // so the button follows the last checked device.
            this.IsContinueButtonEnabled = this._selectedDevice != null;
        }
    }
}
