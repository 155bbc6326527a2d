using System;
using System.ComponentModel.Composition;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Application.Shell;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General.Composition;
using BelreVo.Platform.Application.ICS.Model;

namespace BelreVo.Platform.Application.ICS.Application.Services
{
    /// <summary>
    /// Service that lets the embedded javascript tell the main machine of the application to perform specific tasks that are difficult to
    /// do otherwise.
    /// </summary>
    [PartCreationPolicy(CreationPolicy.Any)]
    [Export(typeof(IApplicationService))]
    class ApplicationService : IApplicationService
    {
        #region Properties

        private IServiceProvider Services { get; set; }
        private ShellViewModel ShellViewModel { get; set; }
        #endregion //Properties

        #region Constructors

        /// <summary>
        /// MEF supplies the UI service provider and the shell view model; both must be non-null.
        /// </summary>
        [ImportingConstructor]
        public ApplicationService([UIServices] IServiceProvider services,
                                  ShellViewModel shellViewModel)
        {
            Contract.Requires(services != null, "services != null");
            Contract.Requires(shellViewModel != null, "shellViewModel != null");

            Services = services;
            this.ShellViewModel = shellViewModel;
        }

        #endregion //Constructors
        #region IApplicationService Members

        public void MonitorBatchJobAsync(int jobId)
        {
            // Despite the name this only schedules the work on the UI thread and returns at once;
            // MonitorBatchJob runs later.
            this.Services.GetServiceOrThrow<ICoordinator>().ScheduleOnUI(() => { ShellViewModel.MonitorBatchJob(jobId); });
        }

        public void SaveApplicationStateAsync()
        {
            // Runs synchronously on the calling thread despite the Async suffix; a missing State
            // service throws.
            StateManager saveStateManager = new StateManager();

            State state = this.Services.GetServiceOrThrow<State>();
            saveStateManager.SaveApplicationState(state);
        }

       /// <summary>
       /// Gets the state of the application from the singleton state that is running in the application.
       /// </summary>
       /// <returns>The current state of the internal application.</returns>
        public ControllerStateWrapper GetApplicationState()
        {
            Contract.Ensures(Contract.Result<ControllerStateWrapper>() != null);
            // A new wrapper is built on every call around the shared State and resource manager,
            // so it is never null.
            ControllerStateWrapper wrapper = new ControllerStateWrapper(this.Services.GetServiceOrThrow<State>(),
                                                                        this.Services.GetServiceOrThrow<IStaticResourceManager>());
            return wrapper;
        }
        #endregion //IApplicationService Members
    }
}
