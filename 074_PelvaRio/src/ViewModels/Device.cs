/*
 * Builds a checkable device row from a serialized device record, turning raw fields into display
 * strings once, in the constructor. The last-use date prefers LastLoginDate and falls back to
 * CreatedDate. FriendlyName is split on '|' into the Windows user name and the device name, with
 * "Unknown" used for any missing part. Only IsChecked changes later, and each assignment raises
 * PropertyChanged.
 */
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using PelvaRio.Serializations;

namespace PelvaRio.ViewModels
{
    /// <summary>
    /// View model for a device row in the transfer dialog
    /// </summary>
    public class Device : INotifyPropertyChanged
    {
        private bool _isChecked;

        public string DeviceName { get; set; }
        public string WindowsUsername { get; set; }
        public string LastUseDate { get; set; }
        public string ID { get; set; }

        /// <summary>
        /// Whether the checkbox in the view should be checked
        /// </summary>
        public bool IsChecked
        {
            get { return _isChecked; }
            set
            {
                _isChecked = value;
                // Raises the notification on every assignment, even when the value is unchanged.
                OnPropertyChanged();
            }
        }

        public Device(string deviceID, PelvaRio.Serializations.Device data)
        {
            ID = deviceID;

            // DateTime.MinValue marks an absent date, so a record with no login date shows its
            // creation date instead.
            DateTime lastUsedUtc = data.LastLoginDate != DateTime.MinValue ? data.LastLoginDate : data.CreatedDate;
            // The date is converted to local time and formatted with the current culture, for
            // example "Monday, 03 June 2024"; if both dates are MinValue the text is "Unknown".
            LastUseDate = lastUsedUtc != DateTime.MinValue ? lastUsedUtc.ToLocalTime().ToString("dddd, dd MMMM yyyy") : "Unknown";

            if (string.IsNullOrEmpty(data.FriendlyName))
            {
                WindowsUsername = "Unknown";
                DeviceName = "Unknown";
            }
            else
            {
                // Example: "alice|LAPTOP-1" gives "alice" and "LAPTOP-1", while "alice" alone
                // gives "alice" and "Unknown"; any parts after the second are dropped.
                string[] deviceComponents = data.FriendlyName.Split('|');
                WindowsUsername = deviceComponents.Length > 0 ? deviceComponents[0] : "Unknown";
                DeviceName = deviceComponents.Length > 1 ? deviceComponents[1] : "Unknown";
            }
        }

        #region INotifyPropertyChanged
        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
        #endregion
    }
}
