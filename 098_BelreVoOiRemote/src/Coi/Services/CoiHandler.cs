/*
 * Receives COI events as a COM-visible component and runs the matching feature. The host must set
 * CoiDirectorInternal first: its setter sets up the Office globals, the feature store and the
 * invoker, and ProcessCommand relies on all three. For each event, ProcessCommand keeps the last
 * dot-separated part of ActionID, looks up that feature by id and invokes it. Any exception is
 * logged with the full ActionID and goes no further.
 */
using BelreVo.Interop.CoiDirector;
using BelreVo.OiRemote.Common.Interfaces;
using BelreVo.OiRemote.Common.Services;
using BelreVo.OiRemote.Features.Services;
using BelreVo.Utilities.Atlas;
using System;
using System.Linq;
using System.Runtime.InteropServices;

namespace BelreVo.OiRemote.Coi.Services
{
    [ComVisible(true)]
    [ProgId("OiRemote.CoiHandler")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("66E31C86-6430-4708-88E9-9BD5761E0002")]
    public class CoiHandler : ICoiComponent
    {
        private ICoiDirectorInternal _coiDirectorInternal;
        private FeatureDefinitionStore _featureDefinitionStore;
        private FeatureInvoker _featureInvoker;
        private IOfficeApplicationGlobals _officeApplicationGlobals;

        /// <summary>
        /// Declared async void, so callers get no task; the try/catch is the only thing that stops
        /// an exception from reaching the caller's synchronization context. If the setter has not
        /// run yet, the null fields throw here and the error is only logged.
        /// </summary>
        public async void ProcessCommand(ICoiEvent coiEvent)
        {
            try
            {
                // Example: "Sidebar.ExpandSidebar" gives "ExpandSidebar". An ActionID with no
                // non-empty segments makes Last() throw, and the catch below logs it.
                var actionId = coiEvent.ActionID.Split(new[] { '.' }, StringSplitOptions.RemoveEmptyEntries).Last();
                // The result is passed to InvokeAsync unchanged, including when the store returns
                // null for an unknown id.
                var featureDefinition = await _featureDefinitionStore.GetFeatureByIdAsync(actionId);

                await _featureInvoker.InvokeAsync(featureDefinition);
            }
            catch (Exception e)
            {
                Log.Error($"Unable to process command: {coiEvent.ActionID}", e);
            }
        }

        public ICoiDirectorInternal CoiDirectorInternal
        {
            get => _coiDirectorInternal;
            set
            {
                // Switch to explicit ShutdownMode since we will be controlling the lifetime of the pane,
                // but not the main window that is instantiated by WPF, since we are running in a foreign application
                AppDomainEnvironment.FixShutdownMode();

                _coiDirectorInternal = value;
                _officeApplicationGlobals = OfficeApplicationGlobals.Instance;
                // InitializeOfficeApplicationGlobals ignores later calls once an application is
                // stored, so a second director does not replace the first host application.
                _officeApplicationGlobals.InitializeOfficeApplicationGlobals(_coiDirectorInternal.Context.Application);

                _featureDefinitionStore = new FeatureDefinitionStore(_officeApplicationGlobals);
                _featureInvoker = new FeatureInvoker(CoiDirectorInternal, msg => Log.Debug(msg));
            }
        }
    }
}
