/*
 * Exposes a read-only view of the current Outlook state: connectivity, the latest snapshot, the
 * selected and content items, matched entities, folder and window.
 */
using System.Collections.Generic;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Outlook;
using BelreVo.Utilities.Office.Outlook;

namespace BelreVo.TaskPane.Panes.OutlookMain.Interfaces
{
    public interface ISioContext
    {
        bool IsOnline { get; }

        SidebarOutlookContextSnapshot LatestContextSnapshot { get; }

        OutlookObjKey CurrentSelectedItemKey { get; }

        OutlookObjType CurrentSelectedItemType { get; }

        OutlookObjKey CurrentContentItemKey { get; }

        IList<IEntity> CurrentMatchedEntities { get; }

        /// <summary>
        /// Every member is get-only, so implementers decide when values change.
        /// </summary>
        bool IsSelectionSubjectOfEditor { get; }

        OutlookObjKey CurrentFolder { get; }

        OutlookWindowRef CurrentWindow { get; }

    } ; 

}
