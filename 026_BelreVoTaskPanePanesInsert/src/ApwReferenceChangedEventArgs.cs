/*
 * Event data carrying one ReferenceUpdateInformation, which is set by the constructor and cannot
 * be changed by consumers.
 */
using System;

using BelreVo.Utilities.Office.ReferenceManagerWrapper;

namespace BelreVo.TaskPane.Panes.Insert
{
    public class ApwReferenceChangedEventArgs : EventArgs
    {
        public ReferenceUpdateInformation ReferenceUpdateInformation
        {
            get;
            private set;
        }

        public ApwReferenceChangedEventArgs(ReferenceUpdateInformation update)
        {
            this.ReferenceUpdateInformation = update;
        }
    }
}
