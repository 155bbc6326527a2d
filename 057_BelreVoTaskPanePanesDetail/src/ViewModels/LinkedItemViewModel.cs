using System;
using System.Diagnostics;
using System.IO;
using System.Windows.Input;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Detail.Properties;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.Word;

namespace BelreVo.TaskPane.Panes.Detail.ViewModels
{
    /// <summary> View model for linked item </summary>
    public class LinkedItemViewModel : ViewModelBase
    {
        /// <summary>Backing field for the ItemInfo property.</summary>
        private ILinkedItemInfo _itemInfo;

        /// <summary>Linked item view model constructor.</summary>
        public LinkedItemViewModel()
        {}

        #region Properties

        /// <summary>Gets the <see cref="ILinkedItemInfo"/> for the item.</summary>
        public ILinkedItemInfo ItemInfo
        {
            get { return _itemInfo; }
            set
            {
                _itemInfo = value;
                OnPropertyChanged("ItemInfo");
            }
        }

        private ICommand _openFileLocationCommand;
        /// <summary>Open the folder location of this link item.</summary>
        public ICommand OpenFileLocationCommand
        {
            get { return _openFileLocationCommand; }
            private set
            {
                _openFileLocationCommand = value;
                OnPropertyChanged("OpenFileLocationCommand");
            }
        }

        private ICommand _refreshLinkedItemComand;
        /// <summary>Refresh this linked item.</summary>
        public ICommand RefreshLinkedItemCommand
        {
            get { return _refreshLinkedItemComand; }
            private set
            {
                _refreshLinkedItemComand = value;
                OnPropertyChanged("RefreshLinkedItemCommand");
            }
        }

        /// <summary>True if the ItemInfo is not null, meaning we contain linked item information.</summary>
        public bool HasLinkedItemInfo { get { return ItemInfo != null; } }
        #endregion

        /// <summary>
        /// Refreshes the linked item values.
        /// </summary>
        public void Refresh(ILinkedItemInfo selectedItem)
        {
            try
            {
                ItemInfo = selectedItem;

                // Create ICommand to open the folder location of this item.
                OpenFileLocationCommand = new RelayCommand(o => 
                    OpenInExplorer(ItemInfo.SourceFilePath)
                );

                // Both commands are rebuilt on each refresh. The refresh command ignores this item
                // and acts on the global director.
                RefreshLinkedItemCommand = new RelayCommand(o =>
                    ActiveObjectRefresher.RefreshLinkedItem(Globals.CoiDirector)
                );
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        /// <summary>
        /// Open the specified folder path in explorer.
        /// </summary>
        /// <param name="path"></param>
        private void OpenInExplorer(string path)
        {
            if (Directory.Exists(path))
            {
                // The path is quoted so folders with spaces open as a single argument.
                Process.Start("explorer", "\"" + path + "\"");
            }
            else
            {
                // A missing folder is only logged; the user sees nothing.
                TPLogger.Error("Specified folder location for linked item not found: " + path);
            }
        }
    }
}
