/*
 * Opens a feature in the form its UI options ask for. Sidebar features are shown by posting a COI
 * event that carries the feature id. Dialog features go through a command that calls
 * OiRemoteWindow.Show. The director, log action and optional window are passed unchanged to the
 * window.
 */
using System;
using System.Threading.Tasks;
using System.Windows.Input;
using BelreVo.OiRemote.Features.Models;
using BelreVo.OiRemote.Features.Options;
using BelreVo.OiRemote.Windows;
using BelreVo.OiRemote.Windows.Interfaces;
using BelreVo.Interop.CoiDirector;
using BelreVo.Interop.CoiEvent;
using BelreVo.Utilities.Atlas;

namespace BelreVo.OiRemote.Features.Services
{
    public class FeatureInvoker
    {
        private readonly ICoiDirectorInternal _coiDirector;
        private readonly IOiRemoteWindow _featureWindow;
        private readonly Action<string> _logAction;
        private readonly ICommand _openOiRemoteWindowCommand;

        public FeatureInvoker(ICoiDirectorInternal coiDirector, Action<string> logAction, IOiRemoteWindow featureWindow = null)
        {
            _coiDirector = coiDirector ?? throw new ArgumentNullException(nameof(coiDirector));
            _logAction = logAction;
            _featureWindow = featureWindow;
            _openOiRemoteWindowCommand = new RelayCommand(OpenOiRemoteWindow);
        }

        /// <summary>
        /// Dispatch is on the runtime type of the UI options. Anything else, including null, throws
        /// ArgumentOutOfRangeException. The work is done before returning, so the task is already
        /// complete.
        /// </summary>
        public Task InvokeAsync(FeatureDefinition featureDefinition)
        {
            switch (featureDefinition.UI)
            {
                case SidebarOptions _:
                    ShowOiRemoteSidebar(featureDefinition);
                    break;

                case DialogOptions _:
                    _openOiRemoteWindowCommand.Execute(featureDefinition);
                    break;

                default:
                    throw new ArgumentOutOfRangeException();
            }

            return Task.CompletedTask;
        }

        private void ShowOiRemoteSidebar(FeatureDefinition featureDefinition)
        {
            // If the new object does not implement ICoiEvent, the method returns without posting
            // anything.
            if (!(new CoiEventImplClass() is ICoiEvent coiEvent))
                return;

            coiEvent.ActionID = "Sidebar.ShowOiRemoteTab";
            // Only the feature id, for example "MercuryChat", travels with the event.
            coiEvent.SetProperty("SidebarParam", featureDefinition.Id);

            _coiDirector.PostCoiEvent(coiEvent);
        }

        private void OpenOiRemoteWindow(object featureDefinitionObject)
        {
            // Guards the untyped command parameter, accepting only a FeatureDefinition.
            if (!(featureDefinitionObject is FeatureDefinition featureDefinition))
                throw new ArgumentException("Argument is not a feature definition object", nameof(featureDefinitionObject));

            OiRemoteWindow.Show(featureDefinition, _logAction, _coiDirector, _featureWindow);
        }
    }
}
