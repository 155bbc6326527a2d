/*
 * Carries event data. SelectionChangedEventArgs holds a selection snapshot that stays settable
 * after construction, while EditModeChangedEventArgs holds an edit-mode flag fixed by its
 * constructor.
 */
using System;

namespace BelreVo.Utilities.Office
{
    public class SelectionChangedEventArgs : EventArgs
    {
        public OfficeSelectionInfoBase SelectionInfo { get; set; }

        public SelectionChangedEventArgs(OfficeSelectionInfoBase info)
        {
            this.SelectionInfo = info;
        }
    }

    public class EditModeChangedEventArgs : EventArgs
    {
        public bool InEditMode
        {
            get;
            private set;
        }

        public EditModeChangedEventArgs(bool isInEditMode)
        {
            this.InEditMode = isInEditMode;
        }
    }
}
