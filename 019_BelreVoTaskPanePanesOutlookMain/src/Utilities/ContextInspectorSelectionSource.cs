using BelreVo.Utilities.Office.Outlook;
using BelreVo.Utilities.Atlas;

#pragma warning disable 1591

namespace BelreVo.TaskPane.Panes.OutlookMain.Utilities
{
    // Only Apointments may be made in-valid for Re-Parse.  This incorpoates
    // changes for recurrenece patterns.
    public class ContextInspectorSelectionSource : ISelectionSource
    {
        private readonly OutlookWindowRef _windowRef;
        private readonly OutlookObjKey _selecteditemKey;

        // Polled on Construction and then on Query.
        // Query Result Unchanged if Polling Fails.
        private bool _windowIsActive;
        private bool _selectedItemIsInvalid;

        public bool HasSourceBeenModified { get; private set; }
        public bool HasSourceStateBeenModified { get; private set; }


        // A WordDocumentSource is a selection source which determines if a tracked window has become active.
        public ContextInspectorSelectionSource(OutlookWindowRef windowRef, OutlookObjKey selectedObjKey)
        {
            _windowRef = windowRef;
            _selecteditemKey = selectedObjKey;
            // The first poll only records the starting state; both flags are then cleared so the
            // first query reports no change.
            Poll();

            // Set State so that HasSource[]BeenModified Methods Return False on First Access.
            HasSourceBeenModified = false;
            HasSourceStateBeenModified = false;
        }

        // Poll to Update Internal State
        public void Poll()
        {
            bool selectedItemIsInvalid = false;

            bool windowIsActive = WinApi.IsWindowVisible(_windowRef.Handle);

            // The item is fetched only while the window is visible; a hidden window counts as
            // having no recurrence change.
            if (windowIsActive)
            {
                // Task pane should not be null here, since main thing here is to monitor the changes
                // if any in the Word Editor based context Inspector
                var taskPane = Lib.Globals.OutlookApplication;
                if (taskPane != null)
                {
                    // Get an outlook item.
                    using (var obj = ((OutlookApplication)taskPane).FetchObject(_selecteditemKey))
                    {
                        if (obj is OutlookAppointment item)
                        {
                            selectedItemIsInvalid = item.HasRecurrenceBeenModified;
                        }
                    }
                }
            }

            // No exceptions, so update state
            HasSourceBeenModified = windowIsActive != _windowIsActive;
            HasSourceStateBeenModified = selectedItemIsInvalid != _selectedItemIsInvalid;
            _windowIsActive = windowIsActive;
            _selectedItemIsInvalid = selectedItemIsInvalid;
        }
    } //end class ContextInspectorSelectionSource
} //end namespace BelreVo.TaskPane.Panes.OutlookMain.Utilities
