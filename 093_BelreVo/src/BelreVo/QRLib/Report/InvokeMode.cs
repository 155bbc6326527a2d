/*
 * Holds a set of boolean flags in InvokeMode alongside a base view model for wizard dialogs. The
 * view model exposes Cancel, Help, Previous, Next, multiple-area and End commands. Each command is
 * created on first use and passes the command parameter and a button id to OnWizardButton. That
 * method records the id in stClickedId and sets bIsValid. It then closes the window when the
 * command parameter is a Window, so the caller can read both after the dialog returns. Help
 * instead opens the link that HelpLink resolves from configuration, using the keyword a subclass
 * supplies through HelpLinkKeyword. Derived dialogs raise PropertyChanged through
 * OnPropertyChanged to keep the view in step.
 */
namespace BelreVo.QRLib.Report
{
    /// <summary>
    /// Plain settable flags with no logic of their own. Each one defaults to false.
    /// </summary>
    class InvokeMode
    {
        public bool ShowDlg { get; set; }
        public bool Property{ get; set; }
        public bool Control{ get; set; }
        public bool EditMta{ get; set; }
        public bool FirstDlg{ get; set; }
        public bool SecondDlg{ get; set; }
        public bool Update{ get; set; }
        public bool GetOptFromDlg { get; set; }
        public bool DlgOnly { get; set; }
        public bool MultipleArea { get; set; }
        public bool MainmenuFallback { get; set; }
        public bool UpdateIdentifier { get; set; }
        public bool UpdateOnProperty { get; set; }
        public bool XReport { get; set; }
        public bool InitJson { get; set; }
    }

    /// <summary>
    /// Handles open/close and different actions of a wizard dialog.
    /// 
    /// </summary>
    class DlgOption_ViewModel : System.ComponentModel.INotifyPropertyChanged
    {
        // Construct a DlgOption_VeiwModel using a reportOpt from the master wizard.
        public DlgOption_ViewModel(ReportOpt reportOpt_, InvokeMode invokeMode_)
        {
            // The options object is held by reference, so changes made by a derived dialog are
            // seen by whoever passed it in.
            reportOpt = reportOpt_;
            invokeMode = invokeMode_;
            // A dialog counts as invalid until a closing button other than Cancel is pressed.
            bIsValid = false;
        }
        protected ReportOpt reportOpt;
        public InvokeMode invokeMode { get; set; }
        /// <summary>
        /// The id of the last button handled by OnWizardButton, or null before any click.
        /// </summary>
        public string stClickedId { get; set; }
        //#################################################
        //# The commands used in the view.
        //#################################################
        RelayCommand _CancelDialog;
        RelayCommand _HelpDialog;
        RelayCommand _PrevDialog;
        RelayCommand _NextDialog;
        RelayCommand _MARDialog;
        RelayCommand _EndDialog;

        public System.Windows.Input.ICommand CancelDialog
        {
            get
            {
                if (_CancelDialog == null)
                {
                    // The view must bind CommandParameter to its Window. OnWizardButton receives
                    // it as sender and can only close a Window.
                    _CancelDialog = new RelayCommand(param => this.OnWizardButton(param, "IDCANCEL"));
                }
                return _CancelDialog;
            }
        }
        public System.Windows.Input.ICommand HelpDialog
        {
            get
            {
                if (_HelpDialog == null)
                {
                    _HelpDialog = new RelayCommand(param => this.OnWizardButton(param, "IDM_HELP"));
                }
                return _HelpDialog;
            }
        }
        public System.Windows.Input.ICommand PrevDialog
        {
            get
            {
                if (_PrevDialog == null)
                {
                    _PrevDialog = new RelayCommand(param => this.OnWizardButton(param, "IDM_PREV"));
                }
                return _PrevDialog;
            }
        }
        public System.Windows.Input.ICommand NextDialog
        {
            get
            {
                if (_NextDialog == null)
                {
                    _NextDialog = new RelayCommand(param => this.OnWizardButton(param, "IDM_NEXT"));
                }
                return _NextDialog;
            }
        }

        public System.Windows.Input.ICommand MARDialog
        {
            get
            {
                if (_MARDialog == null)
                {
                    _MARDialog = new RelayCommand(param => this.OnWizardButton(param, "IDM_MULTIPLEAREA"));
                }
                return _MARDialog;
            }
        }
        public System.Windows.Input.ICommand EndDialog
        {
            get
            {
                if (_EndDialog == null)
                {
                    _EndDialog = new RelayCommand(param => this.OnWizardButton(param, "IDM_END"));
                }
                return _EndDialog;
            }
        }
        //#################################################
        // Handles wizard button actions.
        //#################################################
        public virtual void OnWizardButton(object sender, string stClickedId_)
        {
            // The id is recorded for every click, including Help and unknown ids that leave the
            // dialog open.
            stClickedId = stClickedId_;
            switch (stClickedId)
            {
                case "IDM_HELP":
                    // The user has clicked on Help.  Open the help link.
                    if(HelpLink != "") System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo(HelpLink));
                    break;
                case "IDCANCEL":
                    // The user has clicked on Cancel.   Close the dialog.
                    bIsValid = false;
                    // bIsValid stays false here, so a caller checking it treats Cancel as
                    // abandoning the dialog.
                    if (sender is System.Windows.Window) (sender as System.Windows.Window).Close();
                    break;
                case "IDM_PREV":
                case "IDM_NEXT":
                case "IDM_MULTIPLEAREA":
                case "IDM_END":
                    // The user has clicked on one of the write buttons, close the dialog.
                    bIsValid = true;
                    if (sender is System.Windows.Window) (sender as System.Windows.Window).Close();
                    break;
                default:
                    break;
            }
        }
        // Is this dialog valid?
        public bool bIsValid { get; set; }
        // Destroy a dialog.
        // This can be overridden, but make sure to call the base method.
        public virtual void OnUniniDlg() { }
        // Help Link
        public string HelpLink { get { return QuickReportUI.Repository.Instance.GetConfig(HelpLinkKeyword(), @""); } }
        // htm File path
        public virtual string HelpLinkKeyword() { return @""; }

        //#################################################
        // Property change notification, so we stay in sync with the view.
        //#################################################
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        protected virtual void OnPropertyChanged(string propertyName)
        {
            // Copying the delegate to a local first means a handler removed by another thread
            // between the null check and the call cannot cause a null call.
            System.ComponentModel.PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null)
            {
                var e = new System.ComponentModel.PropertyChangedEventArgs(propertyName);
                handler(this, e);
            }
        }
    }
}
