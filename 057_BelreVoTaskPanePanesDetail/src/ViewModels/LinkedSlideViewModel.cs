using System;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Atlas;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Office.PowerPoint;
using BelreVo.Utilities.Office.PowerPoint.Interfaces;

namespace BelreVo.TaskPane.Panes.Detail.ViewModels
{
    /// <summary> View model for linked slide </summary>
    public class LinkedSlideViewModel : ViewModelBase
    {
        /// <summary>Linked slide view model constructor.</summary>
        public LinkedSlideViewModel()
        {}

        /// <summary>Backing field for the ItemInfo property.</summary>
        private ILinkedSlide _itemInfo;
        /// <summary>Gets the <see cref="ILinkedSlide"/> for the slide.</summary>
        public ILinkedSlide ItemInfo
        {
            get { return _itemInfo; }
            set
            {
                _itemInfo = value;
                OnPropertyChanged("ItemInfo");
            }
        }

        /// <summary>
        /// Refreshes the linked item values.
        /// </summary>
        public void Refresh(SelectionChangedEventArgs eventArgs)
        {
            try
            {
                // Any selection other than a linked slide leaves the previous ItemInfo in place.
                LinkedSlideSelection linkedSlideSelection = eventArgs.SelectionInfo.SelectedObject as LinkedSlideSelection;
                if (linkedSlideSelection == null) return;

                ItemInfo = Globals.PreslinkInstance.GetLinkedSlideInfo(linkedSlideSelection.LinkedSlide);
            }
            catch (Exception e)
            {
                OfficeLogger.Error(e);
            }
        }        
    }
}
