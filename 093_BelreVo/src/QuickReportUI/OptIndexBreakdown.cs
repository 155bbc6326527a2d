/*
 * Holds the options of an index breakdown report: the chosen formula columns, the available
 * groupings and sector groupings, and a Settings object. Settings raises PropertyChanged only for
 * reference and excelOutput, and the dialog view model listens for exactly those two. Every other
 * setting changes silently. The date fields are serialized with Json.NET's ISO date converter.
 */
using BelreVo.QRLib.Data;
using BelreVo.QRLib.Report;
using BelreVo.QRLib.UI;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Controls;

namespace QuickReportUI
{
	class OptIndexBreakdown : ReportOpt, INotifyPropertyChanged
	{
		// Fields
		private List<Formula> ls_column = new List<Formula>(10);

        public List<Formula> LsColumn
        {
            get { return ls_column; }
        }

        /// <summary>
        /// The public fields and the Groupings and SectorGroupings properties expose the same two
        /// lists.
        /// </summary>
        public List<Grouping> groupings = new List<Grouping>(10);
        public List<Grouping> sectorgroupings = new List<Grouping>(10);

        public List<Grouping> Groupings
        {
            get { return groupings; }
        }

        public List<Grouping> SectorGroupings
        {
            get { return sectorgroupings; }
        }

        public class Grouping
        {
            /// <summary>
            /// The view model casts code to eCodeOr for ordinary groupings and keeps it as an int
            /// for sector groupings.
            /// </summary>
            public int code { get; set; }
            public string name { get; set; }
        }

        public class Settings : INotifyPropertyChanged
        {
            public Identifier equity { get; set; }

            /// <summary>
            /// The backing field is public, so writing it directly bypasses the notification the
            /// view model relies on.
            /// </summary>
            public Identifier _reference;
            public Identifier reference
            {
                get { return _reference; }
                set
                {
                    _reference = value;
                    NotifyPropertyChanged("reference");
                }
            }
            public Identifier localcurrency { get; set; }
            public Identifier currency { get; set; }
            public eCodeOr codeOr { get; set; }
            public int codeSector { get; set; }

            private ExcelOutput _excelOutput;
            public ExcelOutput excelOutput
            {
                get { return _excelOutput; }
                set
                {
                    _excelOutput = value;
                    NotifyPropertyChanged("excelOutput");
                }
            }
            public eFQLMode fqlMode { get; set; }
            [JsonConverter(typeof(IsoDateTimeConverter))]
            public DateTime date { get; set; }
            [JsonConverter(typeof(IsoDateTimeConverter))]
            public DateTime datemax { get; set; }

            private Formula _customgrouping = new Formula();
            /// <summary>
            /// This setter raises no notification, so a new custom formula does not refresh the
            /// dialog.
            /// </summary>
            public Formula customgrouping
            {
                get { return _customgrouping; }
                set { _customgrouping = value; }
            }
            public int xrptMode { get; set; }
            public eChartMode chartMode { get; set; }
            public bool showInputs { get; set; }

            public event PropertyChangedEventHandler PropertyChanged;
            private void NotifyPropertyChanged(String propertyName)
            {
                if (PropertyChanged != null)
                {
                    PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
                }
            }
        }

        // Fields
        private Settings _settings = new Settings();

        // Properties
        public Settings settings
        {
            get { return _settings; }
            set
            {
                _settings = value;
                // This signals that the whole Settings object was replaced. Listeners attached to
                // the previous Settings instance stay on that instance.
                NotifyPropertyChanged("settings");
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        private void NotifyPropertyChanged(String propertyName)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }
    }
}
