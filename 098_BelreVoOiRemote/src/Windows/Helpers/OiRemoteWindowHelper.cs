/*
 * Decides how a feature window is shown when only one may be open. If a window is already open, it
 * is restored or activated instead of creating another. Otherwise the feature's dialog options are
 * checked, and a window is shown modally or modelessly by the preferred mode. That window is
 * either the one passed in or a new one with handlers from the factory.
 */
using System;
using System.Linq;
using System.Windows;
using BelreVo.Interop.CoiDirector;
using BelreVo.OiRemote.Features.Enums;
using BelreVo.OiRemote.Features.Models;
using BelreVo.OiRemote.Features.Options;
using BelreVo.OiRemote.PrimitiveHandlers.Factories;
using BelreVo.OiRemote.Windows.Interfaces;

namespace BelreVo.OiRemote.Windows.Helpers
{
    internal static class OiRemoteWindowHelper
    {
        public static void BringToFront(IOiRemoteWindow openedWindow, Action<string> logAction)
        {
            if (openedWindow == null)
                throw new ArgumentNullException(nameof(openedWindow));

            // A minimized window is only restored here, not also activated; Activate serves a
            // window that is on screen but may lack focus.
            if (openedWindow.WindowState == WindowState.Minimized)
            {
                if (logAction != null)
                    logAction("Restoring minimized OiRemote window: '" + openedWindow.Title + "'");

                // If minimized, restore it to normal state
                openedWindow.WindowState = WindowState.Normal;
            }
            else
            {
                if (logAction != null)
                    logAction("Activating opened OiRemote window: '" + openedWindow.Title + "'");

                // Otherwise, activate it (in case it doesn't have user focus)
                openedWindow.Activate();
            }
        }

        public static void ShowWindow(IOiRemoteWindow openedWindow, FeatureDefinition featureDefinition, 
            Action<string> logAction, ICoiDirectorInternal coiDirector, IOiRemoteWindow featureWindow = null)
        {
            // The open-window check comes before any validation, so a second launch of a feature
            // with bad options still just brings the open window forward.
            if (openedWindow != null)
            {
                BringToFront(openedWindow, logAction);
                return;
            }

            // The cast throws InvalidCastException when the feature's UI is not DialogOptions,
            // before any window is built.
            var options = (DialogOptions)featureDefinition.UI;

            // Guard against corrupted configurations of the feature catalog:
            if (options.SupportedModes == null || !options.SupportedModes.Any())
            {
                throw new ArgumentException("SupportedModes cannot be null or empty.");
            }
            // Example: SupportedModes {Modeless} with PreferredMode Modal fails here, before the
            // log line and before any window or handlers are created.
            if (!options.SupportedModes.Contains(options.PreferredMode))
            {
                throw new ArgumentException("Preferred Mode is not supported.");
            }

            if (logAction != null)
                logAction("Launching new OiRemote window: '" + featureDefinition.UI.Title + "'");

            // A supplied featureWindow skips both window creation and the handler factory, and
            // coiDirector is then not used.
            var window = featureWindow ?? new OiRemoteWindow(featureDefinition, PrimitiveHandlersFactory.Create(coiDirector));

            switch (options.PreferredMode)
            {
                case Modality.Modal:
                    // ShowDialog blocks until the window closes, while Show returns at once; any
                    // mode other than Modal falls through to Show.
                    window.ShowDialog();
                    break;
                case Modality.Modeless:
                default:
                    window.Show();
                    break;
            }
        }
    }
}
