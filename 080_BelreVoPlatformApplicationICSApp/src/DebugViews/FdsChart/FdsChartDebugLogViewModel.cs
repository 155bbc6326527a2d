/*
 * Exposes the FdsChartDebuggerService log to a view as an observable collection, with a computed
 * count and a command that clears the log. The constructor loads the current log and then
 * registers a callback under a fixed identifier. Each callback replaces the whole collection with
 * a fresh GetLog result, and LogCount follows through its collection dependency. The clear command
 * acts on the service, so the shown collection changes only through that callback.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Input;

using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;

using GalaSoft.MvvmLight.Command;

namespace BelreVo.Platform.Application.ICS.Application.DebugViews.FdsChart
{
    public class FdsChartDebugLogViewModel : ViewModelBase
    {
        private const string DebuggerCallbackIdentifier = "FdsChartDebugLogViewModel";

        private readonly ObservableCollectionProperty<ChartCall> _log;
        public IEnumerable<ChartCall> Log
        {
            get { return _log.Value; }
            private set { _log.Reset(value); }
        }

        private readonly ComputedProperty<int> _logCount;
        public int LogCount
        {
            get { return _logCount.Value; }
        }

        private readonly RelayCommand _clearLogCommand;

        public FdsChartDebugLogViewModel(IServiceProvider services) : base (services)
        {
            _log = CreateCollection<ChartCall>("Log", services.GetService<FdsChartDebuggerService>().GetLog());
            _logCount = ComputeProperty<int>("LogCount", () => Log.Count());
            // Makes LogCount recompute when the Log collection changes, including the Reset done
            // by the private setter.
            _logCount.AddCollectionDependency(this, "Log");

            _clearLogCommand = new RelayCommand(ClearLogCommandHandler);

            // Registered after _log exists, since OnLogUpdate writes to Log through it.
            services.GetService<FdsChartDebuggerService>().AddLogCallback(DebuggerCallbackIdentifier, OnLogUpdate);
        }

        private void OnLogUpdate()
        {
            Log = Services.GetService<FdsChartDebuggerService>().GetLog();
        }

        private void ClearLogCommandHandler()
        {
            Services.GetService<FdsChartDebuggerService>().ClearLog();
        }

        public ICommand ClearLogCommand { get { return _clearLogCommand; } }
    }
}
