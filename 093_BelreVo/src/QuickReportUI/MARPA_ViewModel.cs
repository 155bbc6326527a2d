/*
 * Holds the editing state behind the multiple-area report list. Load splits the incoming entries
 * into a visible collection bound to the dialog and a private deleted list, and it remembers at
 * most one entry chosen for editing. Each visible entry raises its own delete event, which moves
 * it from the visible collection to the deleted list. Save later writes a status back onto each
 * entry of the option object by matching keys. Edit and delete requests arrive either as button
 * ids routed from the dialog or through per-row actions.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.ComponentModel;
using System.Windows.Input;
using System.Collections.ObjectModel;
using BelreVo.QRLib.Report;
using Newtonsoft.Json;
using BelreVo.QRLib.Data;


namespace QuickReportUI
{
    internal class MARPA_ViewModel : DlgOption_ViewModel
    {
        /// <summary>
        /// Entries marked deleted, whether they arrived deleted in Load or were removed later; Save
        /// looks up keys in this list.
        /// </summary>
        List<XReportPA> _lsXReportPADeleted = new List<XReportPA>();
        /// <summary>
        /// Exposed through LsXReportPA for the dialog. It holds only entries that are not deleted,
        /// in Load order.
        /// </summary>
        ObservableCollection<XReportPA> _lsXReportPAVisible = new ObservableCollection<XReportPA>();

        /// <summary>
        /// Row item for the dialog list: it adds a delete command and a delete event to the plain
        /// option record.
        /// </summary>
        public class XReportPA : OptXReportPA, INotifyPropertyChanged
        {
            public event EventHandler deleteEventHandler;

            /// <summary>
            /// Raises deleteEventHandler with this entry as sender; with no subscriber it does
            /// nothing.
            /// </summary>
            public void Delete()
            {
                if (deleteEventHandler != null)
                {
                    deleteEventHandler(this, EventArgs.Empty);
                }
            }

            private readonly ICommand _deleteXReport;
            public ICommand DeleteXReport
            {
                get { return _deleteXReport; }
            }

            public XReportPA()
                : base()
            {
                // The command ignores its parameter and only calls Delete, so whatever handler
                // Load subscribed decides what deletion does.
                _deleteXReport = new RelayCommand(o => { Delete(); });
            }

            public event PropertyChangedEventHandler PropertyChanged;

            private void NotifyPropertyChanged(string propertyName)
            {
                if (PropertyChanged != null)
                    PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        /// <summary>
        /// The one entry chosen for editing; Save marks the option entry with the same key as
        /// eToEdit. It is null when nothing was chosen or when the chosen row was deleted.
        /// </summary>
        XReportPA xreportToEdit;

        public MARPA_ViewModel(OptMultipleAreaPA optMultipleAreaPA, InvokeMode invokeMode) : base(optMultipleAreaPA, invokeMode)
        {
        }

        public override string HelpLinkKeyword()
        {
            return "MARPA_HelpLink";
        }

        public ObservableCollection<XReportPA> LsXReportPA
        {
            get { return _lsXReportPAVisible; }
        }

        /// <summary>
        /// Copies each option entry into a new row item and wraps range in square brackets, so "x"
        /// becomes "[x]". The source entries are left unchanged. If several entries arrive as
        /// eToEdit, the last one becomes the edit target. Always returns true.
        /// </summary>
        public Boolean Load(OptMultipleAreaPA optMultipleAreaPA)
        {
            foreach (OptXReportPA optXReportPA in optMultipleAreaPA.LsXReportPA)
            {
                XReportPA xreportPA = new XReportPA()
                {
                    key = optXReportPA.key,
                    title = optXReportPA.title,
                    description = optXReportPA.description,
                    range = "[" + optXReportPA.range + "]",
                    status = optXReportPA.status
                };
                // Entries that are already deleted stay out of the visible list and get no delete
                // handler.
                if (optXReportPA.status == eXReportStatus.eDeleted)
                {
                    _lsXReportPADeleted.Add(xreportPA);
                }
                else
                {
                    LsXReportPA.Add(xreportPA);
                    // XReportDelete unsubscribes itself, so each row can trigger its removal only
                    // once.
                    xreportPA.deleteEventHandler += XReportDelete;
                    if (optXReportPA.status == eXReportStatus.eToEdit)
                    {
                        xreportToEdit = xreportPA;
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Returns false unless reportOpt is an OptMultipleAreaPA. Statuses are set on the option's
        /// own entries, matched by key, not on the row items. The edit check comes first, so a key
        /// that is both the edit target and in the deleted list is marked eToEdit. Entries sharing
        /// a key all get the same status.
        /// </summary>
        public Boolean Save(ref ReportOpt reportOpt)
        {
            if (!(reportOpt is OptMultipleAreaPA))
                return false;

            foreach (OptXReportPA xreportPAOpt in (reportOpt as OptMultipleAreaPA).LsXReportPA)
            {
                if (xreportToEdit != null && xreportToEdit.key == xreportPAOpt.key)
                {
                    xreportPAOpt.status = eXReportStatus.eToEdit;
                }
                else if (_lsXReportPADeleted.Exists(o => o.key == xreportPAOpt.key))
                {
                    xreportPAOpt.status = eXReportStatus.eDeleted;
                }
                else
                {
                    xreportPAOpt.status = eXReportStatus.eVisible;
                }
            }
            return true;
        }

        /// <summary>
        /// Writes statuses back only when the base flag bIsValid is set; otherwise the option
        /// entries keep the statuses they came with.
        /// </summary>
        public override void OnUniniDlg()
        {
            if (bIsValid)
            {
                Save(ref reportOpt);
            }
        }

        /// <summary>
        /// Handles wizard button ids forwarded from the dialog and ignores any sender that is not a
        /// MARPA_dialog. IDM_EDITXREPORT makes the selected row the edit target and then fires
        /// IDM_END. IDM_DELXREPORT calls the selected row's own Delete, so the usual event path
        /// removes it. Any other id is ignored.
        /// </summary>
        public void OnMARPAButton(Object sender, String stClickedId_)
        {
            MARPA_dialog marpa_dialog;
            if (sender is MARPA_dialog)
            {
                marpa_dialog = sender as MARPA_dialog;
            }
            else
            {
                return;
            }

            int index;
            if (stClickedId_ == "IDM_EDITXREPORT")
            {
                index = GetSelectedReport(marpa_dialog);
                // SelectedIndex is -1 when nothing is selected; an index outside the visible list
                // is ignored.
                if (index < 0 || index >= LsXReportPA.Count)
                    return;
                xreportToEdit = LsXReportPA[index];
                OnWizardButton(marpa_dialog, "IDM_END");
                return;
            }
            if (stClickedId_ == "IDM_DELXREPORT")
            {
                index = GetSelectedReport(marpa_dialog);
                if (index < 0 || index >= LsXReportPA.Count)
                    return;
                LsXReportPA[index].Delete();
                return;
            }
        }

        int GetSelectedReport(MARPA_dialog marpa_dialog)
        {
            // The index of the marpaReports control is used directly as a position in LsXReportPA.
            return marpa_dialog.marpaReports.SelectedIndex;
        }

        /// <summary>
        /// Handler for each row's delete event. It unsubscribes before moving the row, so a second
        /// Delete on the same row no longer reaches this view model.
        /// </summary>
        void XReportDelete(Object sender, EventArgs e)
        {
            if (!(sender is XReportPA))
                return;
            XReportPA xreportPA = sender as XReportPA;
            xreportPA.deleteEventHandler -= XReportDelete;
            DeleteXReport(xreportPA);
        }

        /// <summary>
        /// Moves the row from the visible list to the deleted list. It clears the edit target if
        /// that target is this row, so Save will not mark a deleted entry for editing.
        /// </summary>
        void DeleteXReport(XReportPA xreportPADel)
        {
            _lsXReportPAVisible.Remove(xreportPADel);
            _lsXReportPADeleted.Add(xreportPADel);
            if (xreportToEdit == xreportPADel)
                xreportToEdit = null;
        }

        /// <summary>
        /// Per-row edit path used by the dialog's click handler; it has the same effect as
        /// IDM_EDITXREPORT, but the row is passed in directly.
        /// </summary>
        public void EditXReport(MARPA_dialog marpa_dialog, XReportPA xreportPAEdit)
        {
            xreportToEdit = xreportPAEdit;
            OnWizardButton(marpa_dialog, "IDM_END");
        }

        public OptMultipleAreaPA OptMultipleAreaPA()
        {
            return reportOpt as OptMultipleAreaPA;
        }
    }

    /// <summary>
    /// Plain record for one report entry as read from and written back to the option object; key
    /// links row items to these entries in Save.
    /// </summary>
    public class OptXReportPA
    {
        public string key { get; set; }

        public string title { get; set; }

        public string description { get; set; }

        public string range { get; set; }

        public eXReportStatus status { get; set; }
    }

    /// <summary>
    /// Option object for the multiple-area dialog; its entry list is what Load reads and Save
    /// updates.
    /// </summary>
    internal class OptMultipleAreaPA : ReportOpt
    {
        List<OptXReportPA> _lsXReportPA = new List<OptXReportPA>(3);

        public List<OptXReportPA> LsXReportPA
        {
            get { return _lsXReportPA; }
        }
    }
}
