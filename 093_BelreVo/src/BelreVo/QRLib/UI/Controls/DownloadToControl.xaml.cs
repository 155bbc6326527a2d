/*
 * Lets the user choose a new or the active spreadsheet and, while the chart option is visible, an
 * FDS or Excel chart, and describes the choice in one line through SelContent. IsNewSheet and
 * IsFDSChart copy themselves into the XRptMode and ChartMode dependency properties. The callbacks
 * of those properties enable or disable the combo box and named parts of its template. Init must
 * run first for the active-sheet text to include a cell; until then that cell text is empty.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Effects;
using System.ComponentModel;
using BelreVo.QRLib.Report;

namespace BelreVo.QRLib.UI.Controls
{
    /// <summary>
    /// DownloadToControl.xaml 的互動邏輯
    /// </summary>
    internal partial class DownloadToControl : UserControl , INotifyPropertyChanged
    {
        #region Private member

        /// <summary>
        /// These flags start true to match the XRptMode default of 0 and the ChartMode default of
        /// eFDSChart.
        /// </summary>
        bool isnewsheet = true;
        bool isfdschart = true;
        bool selcontentempty = false;
        string activeSheetLabel = "";
        string activecell = "";
        string sNewSheet = "New Spreadsheet";
        string sActiveSheet = "Active Spreadsheet";
        string sFDSChart = "FDS Chart";
        string sXLChart = "Excel Chart";
        /// <summary>
        /// Only the -3 mode clears this, and nothing sets it back, so the worksheet panel then
        /// stays disabled.
        /// </summary>
        bool WSPanelEnabled = true;
        #endregion

        #region Constructor

        public DownloadToControl()
        {
            InitializeComponent();
        }
        #endregion

        #region Internal Function
        /// <summary>
        /// Negative XRptMode values lock part of the control. The values 0 and 1 are the ordinary
        /// sheet choices and match no branch of the callback.
        /// </summary>
        const int ARG_XMODE_NONE_CTRL_DISABLED_NS = -4;
        const int ARG_XMODE_NONE_CTRL_DISABLED_NW = -3;
        const int ARG_XMODE_NONE_CTRL_DISABLED_AC = -2;
        const int ARG_XMODE_NEW_SPREADSHEET = 0;
        const int ARG_XMODE_ACTIVE_SPREADSHEET = 1;


        /// <summary>
        /// Parses activecell as a zero-based "row,column" pair and stores a 1-based cell label. For
        /// example, "2,3" gives row 3 and column 4, hence "[D3]". With fewer than two parts the
        /// label is "[A1]", and a non-numeric part makes int.Parse throw.
        /// </summary>
        public void Init(ReportOpt reportopt)
        {
            string[] ssActiveCell = reportopt.activecell.Split(',');
            string strColumn = "A";
            if (ssActiveCell.Length >= 2)
            {
                int iRow = int.Parse(ssActiveCell[0]) + 1;
                int iColumn = int.Parse(ssActiveCell[1]) + 1;
                strColumn = GetExcelColumnName(iColumn);
                activecell = "[" + strColumn + iRow.ToString() + "]";
            }
            else
            {
                activecell = "[" + strColumn + "1" + "]";
            }
            // ActiveSheetLabel raises no change notification, so a binding that has already read
            // it is not told about this new value.
            activeSheetLabel = sActiveSheet + " " + activecell;

        }

        /// <summary>
        /// Converts a 1-based index to letters in bijective base 26. For 28, (28-1)%26 = 1 gives B,
        /// and (28-1)/26 leaves 1, which gives A, so the result is AB. Zero or a negative number
        /// returns an empty string.
        /// </summary>
        private string GetExcelColumnName(int columnNumber)
        {
            int dividend = columnNumber;
            string columnName = String.Empty;
            int modulo;

            while (dividend > 0)
            {
                modulo = (dividend - 1) % 26;
                columnName = Convert.ToChar(65 + modulo).ToString() + columnName;
                dividend = (dividend - modulo) / 26;
            }
            return columnName;
        }

        private bool SelContentEmpty
        {
            get { return selcontentempty; }
            set
            {
                selcontentempty = value;
                NotifyPropertyChanged("SelContent");
            }
        }
        public bool IsNewSheet
        {
            get { return isnewsheet; }
            set
            {
                isnewsheet = value;
                NotifyPropertyChanged("IsNewSheet");
                NotifyPropertyChanged("SelContent");
                // Writing XRptMode runs its callback, but 0 and 1 match no branch there, so this
                // only records the choice in the dependency property.
                XRptMode = isnewsheet ? ARG_XMODE_NEW_SPREADSHEET : ARG_XMODE_ACTIVE_SPREADSHEET;
            }
        }
                     
        public bool IsFDSChart
        {
            get { return isfdschart; }
            set
            {
                isfdschart = value;
                NotifyPropertyChanged("IsFDSChart");
                NotifyPropertyChanged("SelContent");
                // ChartMode's callback sets IsFDSChart back to the same value. A dependency
                // property raises no callback when its value is unchanged, which ends this loop.
                ChartMode = isfdschart ? QuickReportUI.eChartMode.eFDSChart : QuickReportUI.eChartMode.eXLChart;
            }
        }

        public string ActiveSheetLabel
        {
            get
            {
                return activeSheetLabel;
            }
        }

        /// <summary>
        /// New sheet with the chart visible and an FDS chart gives "New Spreadsheet - FDS Chart".
        /// Active sheet with the chart hidden and cell [D3] gives "Active Spreadsheet [D3]". After
        /// the -4 mode the text is empty.
        /// </summary>
        public string SelContent
        {
            get
            {
                if (selcontentempty)
                    return "";
                string strContent = ((isnewsheet) ? sNewSheet : sActiveSheet);
                if (ChartVisibility == Visibility.Visible)
                {
                    strContent = strContent + " - " + ((isfdschart) ? sFDSChart : sXLChart);
                }
                if (!isnewsheet)
                {
                    strContent = strContent + " " + activecell;
                }
                return strContent;
            }
        }
        #endregion

        #region public member

        public event PropertyChangedEventHandler PropertyChanged;
        private void NotifyPropertyChanged(String propertyName)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        public int XRptMode
        {
            get { return (int)GetValue(XRptModeProperty); }
            set { SetValue(XRptModeProperty, value); }
        }

        public static readonly DependencyProperty XRptModeProperty =
            DependencyProperty.Register("XRptMode", typeof(int), typeof(DownloadToControl), new FrameworkPropertyMetadata(0,
                new PropertyChangedCallback(XRptModePropertyChanged)));

        /// <summary>
        /// In the -3 and -2 branches, setting IsNewSheet writes XRptMode back to 0 or 1 from inside
        /// this callback, so the negative code is not kept. The lock remains in
        /// cbXRptMode.IsEnabled and WSPanelEnabled.
        /// </summary>
        private static void XRptModePropertyChanged(DependencyObject obj, DependencyPropertyChangedEventArgs e)
        {
            DownloadToControl dwControl = (DownloadToControl)obj;

            if ((int)e.NewValue == ARG_XMODE_NONE_CTRL_DISABLED_NS)
            {
                dwControl.SelContentEmpty = true;
                dwControl.cbXRptMode.IsEnabled = false;
            }
            else if ((int)e.NewValue == ARG_XMODE_NONE_CTRL_DISABLED_NW)
            {
                dwControl.IsNewSheet = true;
                dwControl.WSPanelEnabled = false;
                // Reapplies the chart logic now that WSPanelEnabled is false, so the worksheet
                // panel is disabled at once.
                ChartModePropertyChanged(obj, dwControl.ChartMode);
            }
            else if ((int)e.NewValue == ARG_XMODE_NONE_CTRL_DISABLED_AC)
            {
                dwControl.cbXRptMode.IsEnabled = false;
                dwControl.IsNewSheet = false;
            }
        }

        public QuickReportUI.eChartMode ChartMode
        {
            get { return (QuickReportUI.eChartMode)GetValue(ChartModeProperty); }
            set { SetValue(ChartModeProperty, value); }
        }
        public static DependencyProperty ChartModeProperty =
            DependencyProperty.Register("ChartMode", typeof(QuickReportUI.eChartMode), typeof(DownloadToControl), new FrameworkPropertyMetadata(QuickReportUI.eChartMode.eFDSChart,
                new PropertyChangedCallback(ChartModePropertyChanged)));
        private static void ChartModePropertyChanged(DependencyObject obj, DependencyPropertyChangedEventArgs e)
        {
            ChartModePropertyChanged(obj, (QuickReportUI.eChartMode)e.NewValue);
        }
        private static void ChartModePropertyChanged(DependencyObject obj, QuickReportUI.eChartMode eNewChartMode)
        {
            DownloadToControl control = (DownloadToControl)obj;

            // Both parts are looked up in the combo box template and are null until that template
            // is applied. The steps that use them are then skipped.
            StackPanel stackpanelWS = control.cbXRptMode.Template.FindName("stackpanelWS", control.cbXRptMode) as StackPanel;
            CheckBox ckShowInputs = control.cbXRptMode.Template.FindName("ckShowInputs", control.cbXRptMode) as CheckBox;

            control.IsFDSChart = (eNewChartMode == QuickReportUI.eChartMode.eFDSChart);
            // An Excel chart forces a new spreadsheet, which in turn writes XRptMode to 0.
            if (!control.IsFDSChart) control.IsNewSheet = true;

            // The worksheet panel needs WSPanelEnabled plus either an FDS chart or a hidden chart
            // option. The show-inputs box needs only the second condition.
            if (stackpanelWS != null)
                stackpanelWS.IsEnabled = control.WSPanelEnabled && ((control.IsFDSChart || control.ChartVisibility != Visibility.Visible));
            if (ckShowInputs != null)
                ckShowInputs.IsEnabled = control.IsFDSChart || control.ChartVisibility != Visibility.Visible;
        }

        public Visibility ChartVisibility
        {
            get { return (Visibility)GetValue(ChartVisibilityProperty); }
            set { SetValue(ChartVisibilityProperty, value); }
        }
        public static DependencyProperty ChartVisibilityProperty =
            DependencyProperty.Register("ChartVisibility", typeof(Visibility), typeof(DownloadToControl), new FrameworkPropertyMetadata(Visibility.Visible,
                new PropertyChangedCallback(ChartVisibilityPropertyChanged)));
        private static void ChartVisibilityPropertyChanged(DependencyObject obj, DependencyPropertyChangedEventArgs e)
        {
            DownloadToControl control = (DownloadToControl)obj;
            // Visibility decides whether the chart text appears in SelContent and whether the
            // template parts are enabled, so both are refreshed.
            control.NotifyPropertyChanged("SelContent");

            ChartModePropertyChanged(obj, control.ChartMode);
        }
        public bool ShowInputs
        {
            get { return (bool)GetValue(ShowInputsProperty); }
            set { SetValue(ShowInputsProperty, value); }
        }
        public static DependencyProperty ShowInputsProperty =
            DependencyProperty.Register("ShowInputs", typeof(bool), typeof(DownloadToControl), new FrameworkPropertyMetadata(true));

        #endregion
    }
}
