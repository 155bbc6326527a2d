/*
 * View model for the economic report dialog. Its constructor runs the AllOptEconRpt initializers
 * in a fixed order, sets a default year range, and picks the radio-button labels according to
 * key-indicator mode. The labels have private setters and announce changes through the base
 * OnPropertyChanged.
 */
using System;

using BelreVo.QRLib.Data;
using BelreVo.QRLib.Report;
using System.Windows.Controls.Primitives;

namespace QuickReportUI
{
    internal class ECONRPT_ViewModel : DlgOption_ViewModel
    {
        public ECONRPT_ViewModel(OptEconRpt optEconRpt_, InvokeMode invokeMode)
            : base(optEconRpt_, invokeMode)
        {
            // Frequency goes first and format after the checkboxes, because the format list is
            // filtered by the chosen frequency and bNominal.
            optEconRpt.allOptEconRpt.InitLsFrequency();
            optEconRpt.allOptEconRpt.InitCheckBox();
            optEconRpt.allOptEconRpt.InitLsFormat();
            optEconRpt.allOptEconRpt.InitCurrency();
            
            InitDefaultValuePeriod();
            InitLabelRadioButton();
        }

        public override string HelpLinkKeyword()
        {
            return "ECONRPT_HelpLink";
        }


        public OptEconRpt optEconRpt { get { return reportOpt as OptEconRpt; } }


        private void InitDefaultValuePeriod()
        {
            // For a current year Y the range becomes Y-3 to Y. Each setter validates through
            // Period and keeps its old value when the result is invalid.
            optEconRpt.periodTo = System.DateTime.Today.Year;
            optEconRpt.periodFrom = optEconRpt.periodTo - 3;
        }

        private void InitLabelRadioButton()
        {
            
            // Key-indicator mode relabels the radio buttons as period counts and moves an eFT
            // selection to e5Y, so eFT is never left selected in that mode.
            if (optEconRpt.bIsKeyIndicator)
            {
                label5Years = "10 periods";
                label10Years = "15 periods";
                label20Years = "20 periods";
                if (optEconRpt.periodSelected == PeriodSlice.eFT)
                {
                    optEconRpt.periodSelected = PeriodSlice.e5Y;
                }
            }
            else
            {
                label5Years = "5 years";
                label10Years = "10 years";
                label20Years = "20 years";
            }
        }

        private string _label5Years;
        public string label5Years
        {
            get
            {
                return _label5Years;
            }
            private set
            {
                _label5Years = value;
                OnPropertyChanged("label5Years");
            }
        }

        private string _label10Years;
        public string label10Years
        {
            get
            {
                return _label10Years;
            }
            private set
            {
                _label10Years = value;
                OnPropertyChanged("label10Years");
            }
        }

        private string _label20Years;
        public string label20Years
        {
            get
            {
                return _label20Years;
            }
            private set
            {
                _label20Years = value;
                OnPropertyChanged("label20Years");
            }
        }
        
    }
}
