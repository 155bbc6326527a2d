/*
 * Holds a menu's items as an observable collection that WPF can bind to. An open flag is pushed to
 * listeners through IsOpenChanged whenever it is set.
 */
using System.Collections.ObjectModel;
using System.ComponentModel;
using BelreVo.SDM.WPF.Events;
using BelreVo.SDM.WPF.ViewModels.Specialized;

namespace BelreVo.SDM.WPF.ViewModels.ContextMenu
{
    public class ContextMenuViewModel : ObservableCollection<ContextMenuItemViewModel>
    {
        public readonly SdmWindowViewModel SdmWindowViewModel;

        public ContextMenuViewModel(SdmWindowViewModel sdmWindowViewModel)
        {
            SdmWindowViewModel = sdmWindowViewModel;
        }

        /// <summary>
        /// Leaves SdmWindowViewModel null, so items of a menu built this way get null from their
        /// SdmWindowViewModel property.
        /// </summary>
        public ContextMenuViewModel()
        {
        }
        private bool _isOpen;
        public bool IsOpen
        {
            get { return _isOpen; }
            // Raises IsOpenChanged on every set, even when the value is the same, and raises no
            // PropertyChanged itself.
            set
            {
                _isOpen = value;
                OnIsOpenChanged();
            }
        }

        public void OnPropertyChanged(string propertyName)
        {
            OnPropertyChanged(new PropertyChangedEventArgs(propertyName));
        }

        public event GenericEventHandler<ContextMenuViewModel, bool> IsOpenChanged;

        protected void OnIsOpenChanged()
        {
            if (IsOpenChanged != null)
                IsOpenChanged(this, IsOpen);
        }

    }
}
