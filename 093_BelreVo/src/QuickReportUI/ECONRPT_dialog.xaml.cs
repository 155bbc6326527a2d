/*
 * Code-behind for the economic report dialog. The option-taking constructor fetches the
 * AllOptEconRpt for a ticker, links it with the options in both directions, and installs an
 * ECONRPT_ViewModel as DataContext before setting the title. The spin handlers step periodFrom or
 * periodTo by one through Period. The From increment and To decrement keep From at least one below
 * To.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using BelreVo.QRLib.Report;
using BelreVo.QRLib.UI.Controls;
using BelreVo.QRLib.Service;

// used for the ViewModel:
using BelreVo.QRLib.Data;

namespace QuickReportUI
{
    /// <summary>
    /// Interaktionslogik für ECONRPT_dialog.xaml
    /// </summary>
    internal partial class ECONRPT_dialog : Window
    {
        public ECONRPT_dialog()
        {
            InitializeComponent();

            // Initialize returns at once for null options, so this constructor leaves DataContext
            // unset, and ECONRPT_ViewModel then returns null.
            Initialize(null, null, null);
            return;
        }


        public ECONRPT_dialog(OptEconRpt opteconrpt, InvokeMode invokeMode, string stTicker, string strTitle)
        {
            InitializeComponent();
            Initialize(opteconrpt, invokeMode, stTicker);
            // Set after Initialize, because Initialize replaces allOptEconRpt with the fetched
            // object.
            opteconrpt.allOptEconRpt.strTitle = strTitle;
        }

        //##################################################################################
        void Initialize(OptEconRpt opteconrpt, InvokeMode invokeMode, string stTicker)
        {
            if (opteconrpt == null)
                return;
            // Service choice comes from the caller's options.
            RemoteFctParams rParams = new RemoteFctParams(opteconrpt.usefuelservice);
            AllOptEconRpt alloptecon_ = ConstituentsEcon.Fetch(stTicker, rParams);
            // Both links must exist before the view model is built: its constructor runs the Init
            // methods, which dereference optEconRpt inside AllOptEconRpt.
            opteconrpt.allOptEconRpt = alloptecon_;
            alloptecon_.optEconRpt = opteconrpt;


            ECONRPT_ViewModel viewmodel_ = new ECONRPT_ViewModel(opteconrpt, invokeMode);
            DataContext = viewmodel_;

            return;
        }

        internal ECONRPT_ViewModel ECONRPT_ViewModel { get { return DataContext as ECONRPT_ViewModel; } }
        //##################################################################################

        private void OnInc(object sender, RoutedEventArgs routedEventArgs, ref string _period)
        {
            Period per_ = new Period(_period);
            _period = (++per_).AsString();
        }

        private void OnDec(object sender, RoutedEventArgs routedEventArgs, ref string _period)
        {
            Period per_ = new Period(_period);
            _period = (--per_).AsString();
        }

        public void OnIncFrom(object sender, RoutedEventArgs routedEventArgs)
        {
            // From rises only while it is at least two below To. For example, From 2021 with To
            // 2024 becomes 2022, but From 2023 with To 2024 stays put.
            if (ECONRPT_ViewModel.optEconRpt.periodFrom < ECONRPT_ViewModel.optEconRpt.periodTo - 1)
            {
                string _period = ECONRPT_ViewModel.optEconRpt.periodFrom.ToString();
                OnInc(sender, routedEventArgs, ref _period);
                ECONRPT_ViewModel.optEconRpt.periodFrom = Convert.ToInt32(_period);
                textboxPeriodFrom.Text = _period;
            }
        }

        public void OnDecFrom(object sender, RoutedEventArgs routedEventArgs)
        {
            // This handler sets no lower bound itself; the periodFrom setter ignores a value
            // Period reports as invalid.
            string _period = ECONRPT_ViewModel.optEconRpt.periodFrom.ToString();
            OnDec(sender, routedEventArgs, ref _period);
            ECONRPT_ViewModel.optEconRpt.periodFrom = Convert.ToInt32(_period);
            textboxPeriodFrom.Text = _period;
        }

        public void OnIncTo(object sender, RoutedEventArgs routedEventArgs)
        {
            string _period = ECONRPT_ViewModel.optEconRpt.periodTo.ToString();
            OnInc(sender, routedEventArgs, ref _period);
            ECONRPT_ViewModel.optEconRpt.periodTo = Convert.ToInt32(_period);
            textboxPeriodTo.Text = _period;
        }

        public void OnDecTo(object sender, RoutedEventArgs routedEventArgs)
        {
            // The mirror of OnIncFrom: To drops only while it is at least two above From.
            if (ECONRPT_ViewModel.optEconRpt.periodTo > ECONRPT_ViewModel.optEconRpt.periodFrom + 1)
            {
                string _period = ECONRPT_ViewModel.optEconRpt.periodTo.ToString();
                OnDec(sender, routedEventArgs, ref _period);
                ECONRPT_ViewModel.optEconRpt.periodTo = Convert.ToInt32(_period);
                textboxPeriodTo.Text = _period;
            }
        }


    }
}
