using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace PelvaRio.ViewModels
{
    /// <summary>
    /// View model for a user serial row in the transfer dialog
    /// </summary>
    public class UserSerial : INotifyPropertyChanged
    {
        private bool _isChecked;

        public string Username { get; }
        public string Serial { get; }

        /// <summary>
        /// Whether the checkbox in the view should be checked
        /// </summary>
        public bool IsChecked
        {
            get { return _isChecked; }
            set
            {
                _isChecked = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Username and Serial are fixed at construction; only IsChecked can change, and it raises
        /// notifications.
        /// </summary>
        public UserSerial(string username, string serial)
        {
            this.Username = username;
            this.Serial = serial;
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
