/*
 * Receives commands from the host's COI director and routes them by action ID. PAC-gated actions
 * go to PacHelper. The rest open dialogs, drive the progress meter, launch web support or start
 * Word/PowerPoint refreshes. CoiDirectorInternal must be set before commands arrive, because its
 * setter hands the host application to the progress meter, and both GetHwnd and the upload window
 * read it. Static flags keep the registry editor and the upload window to one instance each, and
 * their Closed handlers clear the flags. Exceptions thrown while handling a command are logged,
 * not rethrown.
 */
using BelreVo.COIWidgets.CoiHook.RegistryEditorDialog;
using BelreVo.COIWidgets.CoiHook.ReferenceManagerDialog;
using BelreVo.COIWidgets.CoiHook.SettingsManager;
using BelreVo.Interop.CoiDirector;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.Excel;
using System;
using System.Windows;
using System.Runtime.InteropServices;

namespace BelreVo.COIWidgets.CoiHook
{
    [ComVisible(true)]
    [ProgId("COIWidgetsCoiHook.CoiHandler")]
    [Guid("49DFC88B-79D3-4492-BC0B-12B0856F5FD6")]
    public partial class CoiHandler : ICoiComponent
    {
        private ICoiDirectorInternal _coiDirectorInternal;
        /// <summary>
        /// Static, so the single-instance rule for the registry editor spans every CoiHandler in
        /// the process; RegEditorClosed resets it.
        /// </summary>
        private static bool _regeditLaunched;
        private static bool _uploadPortfolioLaunched;
        /// <summary>
        /// One meter per handler, so Start, Update and Complete events reaching this handler share
        /// one reference count.
        /// </summary>
        private readonly ProgressMeterHandler _progressMeter = new ProgressMeterHandler();
        private readonly HarmonizedRefreshAfAgWordPpt _harmonizedRefreshAfAgWordPpt = new HarmonizedRefreshAfAgWordPpt();

        public ICoiDirectorInternal CoiDirectorInternal
        {
            set
            {
                AppDomainEnvironment.FixShutdownMode();
                // The value's Context must cast to ICoiContext. A value whose Context does not
                // throws here, before the field is stored, leaving the previous director in place.
                _progressMeter.SetApplication(((ICoiContext)value.Context).Application);
                _coiDirectorInternal = value;
            }
            get => _coiDirectorInternal;
        }

        public void ProcessCommand(ICoiEvent coiEvent)
        {
            try
            {
                // Mapped PAC IDs are checked first and never reach the switch below.
                // Pac.ShowDialog is not in that map, so it falls through to its own case.
                if (PacHelper.IsPacAction(coiEvent.ActionID))
                {
                    PacHelper.ProcessPacAction(coiEvent.ActionID);
                    return;
                }

                IntPtr hWnd;
                // Action IDs that match no case are ignored without logging.
                switch (coiEvent.ActionID)
                {
                    case "Widgets.RegEdit":
                        // A second request while the editor is open does nothing.
                        if (_regeditLaunched)
                            break;
                        var dialog = new RegEdit();
                        WinApi.SetWindowOwner(dialog, GetHwnd());
                        dialog.Closed += RegEditorClosed;
                        // Show is modeless. The flag is set only after it returns, so a Show that
                        // throws leaves the flag clear. Once set, it stays set until Closed fires.
                        dialog.Show();
                        _regeditLaunched = true;
                        break;
                    case "SettingsManagerUI.LaunchSettingsManagerUI":
                        var settingsManagerDialog = new MainDialog();
                        WinApi.SetWindowOwner(settingsManagerDialog, GetHwnd());
                        // No flag is kept here, because ShowDialog blocks this command until the
                        // settings window closes.
                        settingsManagerDialog.ShowDialog();
                        break;
                    case "Widgets.ReferenceManager":
                        // PRESELECT is optional. A missing property or a non-string value gives
                        // null, which is passed to the dialog.
                        var preselectReference = ((ICoiEvent2)coiEvent).PropertyExists("PRESELECT") ? coiEvent.GetProperty("PRESELECT") as string : null;
                        var rmAppWin = new ReferenceManagerDialog.ReferenceManagerDialog(preselectReference);
                        // An OWNERHWND property on the event overrides the active Office window as
                        // owner. Its value must unbox to IntPtr, or the cast throws and the
                        // command is logged as failed.
                        hWnd = ((ICoiEvent2)coiEvent).PropertyExists("OWNERHWND") ? (IntPtr)coiEvent.GetProperty("OWNERHWND") : GetHwnd();
                        WinApi.SetWindowOwner(rmAppWin, hWnd);
                        rmAppWin.ShowDialog();
                        break;
                    case "Widgets.UploadPortfolio":
                        // Only one Upload Portfolio window at a time. The flag is set once the window
                        // shows, and UploadPortfolioClosed clears it.
                        if (_uploadPortfolioLaunched)
                            break;
                        // The owner here is the Excel window itself, not the active Office window.
                        // The 'as' cast gives null when the host is not Excel.
                        var excelApp = new ExcelApplication(((ICoiContext)CoiDirectorInternal.Context).Application as Microsoft.Office.Interop.Excel.Application);
                        var newCreateIdListApp = new CreateIdentifierList(excelApp);
                        WinApi.SetWindowOwner(newCreateIdListApp, excelApp.Hwnd);
                        newCreateIdListApp.Closed += UploadPortfolioClosed;
                        newCreateIdListApp.Closing += WinApi.SetOwnerAsForegroundOnClosing;
                        newCreateIdListApp.Show();
                        _uploadPortfolioLaunched = true;
                        break;
                    case "Widgets.WebIMSupport":
                        BelreVoIMSupport.OpenWebIM();
                        break;
                    case "ProgressMeter.Start":
                        // The raw event is cast to ICoiEvent2 and wrapped, and
                        // ProgressMeterHandler reports its outcome through the wrapper's Result.
                        _progressMeter.Start(new ProgressMeterStartEvent((ICoiEvent2)coiEvent));
                        break;
                    case "ProgressMeter.Update":
                        _progressMeter.Update(new ProgressMeterUpdateEvent((ICoiEvent2)coiEvent));
                        break;
                    case "ProgressMeter.Complete":
                        _progressMeter.Complete(new ProgressMeterCompleteEvent((ICoiEvent2)coiEvent));
                        break;
                    case "APW.UpdateAllAfAgWordPpt":
                        // The refresh helper creates its own director object, separate from
                        // CoiDirectorInternal.
                        _harmonizedRefreshAfAgWordPpt.HarmonizedRefreshAllAfAg();
                        break;
                    case "APW.UpdateAllAgWordPpt":
                        _harmonizedRefreshAfAgWordPpt.RefreshAllAg();
                        break;
                    case "APW.UpdateAllAfWordPpt":
                        _harmonizedRefreshAfAgWordPpt.RefreshAllAf();
                        break;
                    case "APW.UpdateSelectedAgWordPpt":
                        _harmonizedRefreshAfAgWordPpt.RefreshSelectedAg();
                        break;
                    case "APW.UpdateSelectedAfWordPpt":
                        _harmonizedRefreshAfAgWordPpt.RefreshSelectedAf();
                        break;
                    case "Pac.ShowDialog":
                        PacHelper.ShowPacDialog();
                        break;
                }
            }
            catch (Exception e)
            {
                Log.Error("Caught exception while processing action Id : " + coiEvent.ActionID, e);
            }
        }

        /// <summary>
        /// The active Office window, which owns the dialogs the handler opens; zero when there is none.
        /// </summary>
        private IntPtr GetHwnd()
        {
            OfficeWindow.GetActiveOfficeWindow(CoiDirectorInternal, out var hwnd);
            return hwnd;
        }

        private static void RegEditorClosed(object sender, EventArgs e)
        {
            // Runs when the registry editor closes, letting Widgets.RegEdit open a new one.
            _regeditLaunched = false;
        }

        private static void UploadPortfolioClosed(object sender, EventArgs e)
        {
            try
            {
                _uploadPortfolioLaunched = false;
            }
            catch (Exception exception)
            {
                Log.Error("Error closing Upload Portfolio window", exception);
            }
        }
    }
}
