/*
 * Holds the options for a time-series report: an ordered list of SAColumn columns and a Settings
 * object with date range, rebasing, axis and output choices. Most Settings members raise
 * INotifyPropertyChanged from their setters so a bound view can refresh. dateMin and dateBase100
 * also raise IsBase100AtMin, because that flag is derived from them. When the object goes through
 * Json.NET, dates use the ISO converter and dateSlice uses DateSliceConverter.
 */
using System;
using System.Collections.Generic;
using BelreVo.QRLib.Data;
using BelreVo.QRLib.Report;
using System.ComponentModel;

namespace QuickReportUI
{
    class OptSeriesAnalysis : ReportOpt, INotifyPropertyChanged
    {
        public class Settings : INotifyPropertyChanged
        {
            /// <summary>
            /// currency, dateToday and dateStamp are auto-properties, so changes to them raise no
            /// notification.
            /// </summary>
            public Identifier currency { get; set; }

            private PeriodSlice _periodSlice;
            public PeriodSlice periodSlice
            {
                get { return _periodSlice; }
                set
                {
                    _periodSlice = value;
                    NotifyPropertyChanged("periodSlice");
                }
            }
            private DateSlice _dateSlice;
            /// <summary>
            /// Read and written through DateSliceConverter in JSON; the setter raises only
            /// dateSlice.
            /// </summary>
            [Newtonsoft.Json.JsonConverter(typeof(DateSliceConverter))]
            public DateSlice dateSlice
            {
                get { return _dateSlice; }
                set
                {
                    _dateSlice = value;
                    NotifyPropertyChanged("dateSlice");
                }
            }
            [Newtonsoft.Json.JsonConverter(typeof(Newtonsoft.Json.Converters.IsoDateTimeConverter))]
            public DateTime dateToday { get; set; }
            [Newtonsoft.Json.JsonConverter(typeof(Newtonsoft.Json.Converters.IsoDateTimeConverter))]
            public DateTime dateStamp { get; set; }
            /// <summary>
            /// Both this and _dateBase100 start as null, so IsBase100AtMin starts out true.
            /// </summary>
            private DateTime? _dateMin = null;
            [Newtonsoft.Json.JsonConverter(typeof(Newtonsoft.Json.Converters.IsoDateTimeConverter))]
            public DateTime? dateMin
            {
                get { return _dateMin; }
                set
                {
                    _dateMin = value;
                    NotifyPropertyChanged("dateMin");
                    NotifyPropertyChanged("IsBase100AtMin");
                }
            }
            /// <summary>
            /// Unlike dateMin it is not nullable, so until it is set it holds DateTime's default
            /// value; it plays no part in IsBase100AtMin.
            /// </summary>
            private DateTime _dateMax;
            [Newtonsoft.Json.JsonConverter(typeof(Newtonsoft.Json.Converters.IsoDateTimeConverter))]
            public DateTime dateMax
            {
                get { return _dateMax; }
                set
                {
                    _dateMax = value;
                    NotifyPropertyChanged("dateMax");
                }
            }
            private DateTime? _dateBase100 = null;
            [Newtonsoft.Json.JsonConverter(typeof(Newtonsoft.Json.Converters.IsoDateTimeConverter))]
            public DateTime? dateBase100
            {
                get { return _dateBase100; }
                set
                {
                    _dateBase100 = value;
                    NotifyPropertyChanged("dateBase100");
                    NotifyPropertyChanged("IsBase100AtMin");
                }
            }
            [Newtonsoft.Json.JsonIgnore]
            public bool IsBase100AtMin
            {
                get { return dateMin == dateBase100; }
            }
            /// <summary>
            /// This and the other public backing fields below can be written directly, which
            /// bypasses the setter so no PropertyChanged is raised; Json.NET also sees both the
            /// field and its property.
            /// </summary>
            public bool _indexedData = false;
            public bool indexedData
            {
                get { return _indexedData; }
                set
                {
                    _indexedData = value;
                    NotifyPropertyChanged("indexedData");
                }
            }
            public bool _base100 = false;
            public bool base100
            {
                get { return _base100; }
                set
                {
                    _base100 = value;
                    NotifyPropertyChanged("base100");
                }
            }
            public bool _improvedTimeAxis = false;
            public bool improvedTimeAxis
            {
                get { return _improvedTimeAxis; }
                set
                {
                    _improvedTimeAxis = value;
                    NotifyPropertyChanged("improvedTimeAxis");
                }
            }
            public int _nbSeriesRight = 0;
            /// <summary>
            /// Stored without any range check, and every assignment raises nbSeriesRight.
            /// </summary>
            public int nbSeriesRight
            {
                get { return _nbSeriesRight; }
                set
                {
                    _nbSeriesRight = value;
                    NotifyPropertyChanged("nbSeriesRight");
                }
            }
            private bool _descendingOrder = false;
            public bool descendingOrder
            {
                get { return _descendingOrder; }
                set
                {
                    _descendingOrder = value;
                    NotifyPropertyChanged("descendingOrder");
                }
            }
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
            public eFQLMode _fqlMode;
            public eFQLMode fqlMode
            {
                get { return _fqlMode; }
                set
                {
                    _fqlMode = value;
                    NotifyPropertyChanged("fqlMode");
                }
            }
            /// <summary>
            /// xrptMode and showInputs are plain auto-properties and raise no notification.
            /// </summary>
            public int xrptMode { get; set; }
            public bool showInputs { get; set; }
            public eChartMode _chartMode;
            public eChartMode chartMode
            {
                get { return _chartMode; }
                set
                {
                    _chartMode = value;
                    NotifyPropertyChanged("chartMode");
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
        };
        private Settings _settings = new Settings();
        /// <summary>
        /// Replacing the whole Settings raises only "settings"; listeners on the old object's
        /// events get nothing from the new one.
        /// </summary>
        public Settings settings
        {
            get { return _settings; }
            set
            {
                _settings = value;
                NotifyPropertyChanged("settings");
            }
        }

        private List<SAColumn> ls_column = new List<SAColumn>(10);
        /// <summary>
        /// Getter-only view of a list created with capacity 10; callers change it in place and no
        /// notice is raised.
        /// </summary>
        public List<SAColumn> LsColumn
        {
            get
            {
                return ls_column;
            }
        }

        public OptSeriesAnalysis()
            : base()
        {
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
