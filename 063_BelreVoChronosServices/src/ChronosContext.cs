using System;
using System.Threading.Tasks;
using BelreVo.Interop.CoiDirector;
using BelreVo.Utilities.Office;
using Microsoft.Office.Interop.Outlook;

namespace BelreVo.Chronos.Services
{
    /// <summary>
    /// The Context containing most of the components to create services and other modules
    /// </summary>
    public partial class ChronosContext
    {
        /// <summary>
        /// The back pointer that is used to relaunch CioDirector
        /// </summary>
        public ICoiDirectorInternal CoiDirectorInternal { get; private set; }

        /// <summary>
        /// The Outlook application the context was created in
        /// </summary>
        public ChronosOutlookApplication Application { get; private set; }
        
        /// <summary>
        /// Information about the current office application
        /// </summary>
        public OfficeAppInfo AppInfo { get; private set; }
        
        /// <summary>
        /// The task scheduler used for asynchronous operations that are UI related
        /// </summary>
        public TaskScheduler UiTaskScheduler { get; private set; }
        
        /// <summary>
        /// The task scheduler used for asynchronous operations that are not UI related
        /// </summary>
        public TaskScheduler NonUiTaskScheduler { get; private set; }

        /// <summary>
        /// Create the Chronos Context before addin activation
        /// </summary>
        /// <param name="coiDirectorInternal"></param>
        public ChronosContext(ICoiDirectorInternal coiDirectorInternal)
        {
            // Checked first because the next step dereferences the back pointer's Context to reach
            // the host application.
            if (coiDirectorInternal == null)
            {
                throw new ArgumentException("Expected Back Pointer to be set");
            }
            
            object tmpAppObj = coiDirectorInternal.Context.Application;
            if (tmpAppObj == null)
            {
                throw new ArgumentException("Expected Application to be set");
            }

            // The host object must be an Outlook Object Model Application; any other Office host
            // is rejected here rather than failing later on a null cast.
            Application tmpApp = tmpAppObj as Application;
            if (tmpApp == null)
            {
                throw new ArgumentException("Expected Application from Outlook Object Model");
            }
            
            // Properties are assigned only after every check passes, so a context that throws
            // never holds a partial state.
            CoiDirectorInternal = coiDirectorInternal;
            Application = new ChronosOutlookApplication(tmpApp);
            AppInfo = Application.GetOfficeAppInfo();
            // Captures the synchronization context of the calling thread, so the constructor must
            // run on the UI thread for UI work to be marshalled back to it.
            UiTaskScheduler = TaskScheduler.FromCurrentSynchronizationContext();
            // Non UI work goes to the thread pool scheduler.
            NonUiTaskScheduler = TaskScheduler.Default;
        }
    }
}
