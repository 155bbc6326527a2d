/*
 * Contract for the charting application as its parts see it: the shell view model, state, host
 * settings, active symbols and a dirty flag. It also offers calls to stop listening to events and
 * to close, plus closing and property-change events.
 */
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Application.Shell;
using BelreVo.Platform.ApplicationInterface;
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace BelreVo.Platform.Application.ICS.Application
{
    public interface IChartingApplication
    {
        /// <summary>
        /// Gets the shell view model.
        /// </summary>
        ShellViewModel ShellViewModel { get; }

        IApplicationStateEnumerable State { get; }

        IHostApplicationSettings HostApplicationSettings { get; }



        IEnumerable<String> ActiveSymbols { get; set; }

        bool ApplicationDirty { get; set; }

        void DisableListeningToEvents();

        void Close();

        event EventHandler<ClosingEventArgs> Closing;

        event PropertyChangedEventHandler PropertyChanged;
    }
}
