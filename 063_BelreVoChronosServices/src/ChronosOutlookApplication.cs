/*
 * Extends an Outlook application wrapper with a third notification, the end of the application
 * folders' send/receive, next to the explorer and inspector events it hands to the base class. The
 * enum copies the base class's numbers for the two shared events, so the casts between the two
 * enums stay aligned, and FolderSyncCompletion takes the next number. While that notification is
 * on, SetNotify keeps the application folders' sync object and listens to its SyncEnd.
 * IsNotifyEnabled reads whether that field is null, and SyncEnd raises FolderSyncCompleted with
 * this wrapper as sender.
 */
using System;
using System.Text;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.Outlook;
using Outlook = Microsoft.Office.Interop.Outlook;

namespace BelreVo.Chronos.Services
{
    public enum ChronosOutlookApplicationEvent
    {
        ExplorerEvents = (int)OutlookApplication.OutlookApplicationEvent.ExplorerEvents,
        InspectorEvents = (int)OutlookApplication.OutlookApplicationEvent.InspectorEvents,
        FolderSyncCompletion
    }

    public class ChronosOutlookApplication : OutlookApplication
    {
        /// <summary>
        /// The user property that holds a synced appointment's uid in its feed, as the base class
        /// names its own properties; NumberedUidPropName numbers it per subscription.
        /// </summary>
        public const string UidPropName = @"x-belrevo-chronos-uid";

        /// <summary>
        /// Outlook's send/receive group of the application folders, while folder sync completion is
        /// notified.
        /// </summary>
        private Outlook.SyncObject _appFoldersSyncObject;

        #region Public Static Methods

        /// <summary>
        /// Only number 1 gives the bare name; any other number gets a dash and the number, so 2
        /// gives "x-belrevo-chronos-uid-2". Zero and negative numbers are appended too: 0 gives
        /// "-0" and -3 gives "--3".
        /// </summary>
        public static string NumberedUidPropName(int number)
        {
            var builder = new StringBuilder(UidPropName);
            if (number != 1) builder.Append("-").Append(number);
            return builder.ToString();
        }
        #endregion

        #region Events

        /// <summary>
        /// Raised only while FolderSyncCompletion notification is enabled, once for each end of the
        /// application folders' send/receive.
        /// </summary>
        public event EventHandler<EventArgs> FolderSyncCompleted;
        #endregion

        #region Constructors

        public ChronosOutlookApplication(Outlook.Application app)
            : base(app)
        {
            // Folder sync notification starts off, so IsNotifyEnabled reports false for it until
            // SetNotify turns it on.
            _appFoldersSyncObject = null;
        }
        #endregion

        /// <summary>
        /// A value outside the three members matches no case and returns false.
        /// </summary>
        public bool IsNotifyEnabled(ChronosOutlookApplicationEvent applicationEvents)
        {            
            bool success = false;
            switch (applicationEvents)
            {
                case ChronosOutlookApplicationEvent.ExplorerEvents:
                    success = base.IsNotifyEnabled(OutlookApplication.OutlookApplicationEvent.ExplorerEvents);
                    break;
                case ChronosOutlookApplicationEvent.InspectorEvents:
                    success = base.IsNotifyEnabled(OutlookApplication.OutlookApplicationEvent.InspectorEvents);
                    break;
                case ChronosOutlookApplicationEvent.FolderSyncCompletion:
                    success = _appFoldersSyncObject != null;
                    break;
            }
            return success;
        }

        /// <summary>
        /// Turns the notification of an application event on or off: explorer and inspector events
        /// as the base class does, folder sync completion by the end of the application folders'
        /// send/receive.
        /// </summary>
        public void SetNotify(ChronosOutlookApplicationEvent applicationEvents, bool enable)
        {
            switch (applicationEvents)
            {
                case ChronosOutlookApplicationEvent.ExplorerEvents:
                    base.SetNotify(OutlookApplication.OutlookApplicationEvent.ExplorerEvents, enable);
                    break;
                case ChronosOutlookApplicationEvent.InspectorEvents:
                    base.SetNotify(OutlookApplication.OutlookApplicationEvent.InspectorEvents, enable);
                    break;
                case ChronosOutlookApplicationEvent.FolderSyncCompletion:
                    // The null checks make a repeated enable or disable do nothing, so the handler
                    // is never attached twice.
                    if (enable && _appFoldersSyncObject == null)
                    {
                        // The object is kept so that the same instance can be unsubscribed later,
                        // and its non-null value marks the notification as on.
                        _appFoldersSyncObject = OutlookApp.Session.SyncObjects.AppFolders;
                        _appFoldersSyncObject.SyncEnd += AppFoldersSyncObject_SyncEnd;
                    }
                    else if (!enable && _appFoldersSyncObject != null)
                    {
                        _appFoldersSyncObject.SyncEnd -= AppFoldersSyncObject_SyncEnd;
                        // Clearing the field lets a later enable subscribe again and makes
                        // IsNotifyEnabled report false.
                        _appFoldersSyncObject = null;
                    }
                    break;
            }
        }

        #region Event Firing

        private void OnFolderSyncCompleted(object sender, EventArgs args)
        {
            // With no subscribers nothing is raised.
            if (FolderSyncCompleted != null)
                FolderSyncCompleted(sender, args);
        }

        /// <summary>
        /// Outlook's SyncEnd carries no arguments, so the event goes out with this wrapper as
        /// sender and empty args.
        /// </summary>
        private void AppFoldersSyncObject_SyncEnd()
        {
            OnFolderSyncCompleted(this, EventArgs.Empty);
        }

        #endregion
    }
}
