/*
 * Holds the options for a row-by-column report: a list of row identifiers, a list of column
 * formulas and a Settings object, with settable members raising INotifyPropertyChanged so a bound
 * view can refresh. Settings owns a BasedOn object made of a source identifier, a type and an
 * as-of date, and listens to it. It turns changes of that object's source or type into change
 * notices for three derived enablement flags. Those flags read through BasedOn's type-gated
 * getters, so changing the type hides the source or date without erasing the stored values.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using BelreVo.QRLib.Data;
using BelreVo.QRLib.Report;
using BelreVo.Utilities;
using Identifier = BelreVo.QRLib.Data.Identifier;
using Formula = BelreVo.QRLib.Data.Formula;

namespace QuickReportUI
{
    class OptMinibase : ReportOpt, INotifyPropertyChanged
    {
        /// <summary>
        /// Shared hard-coded column labelled Ticker; static readonly fixes only the reference, so
        /// changing this object's members would affect every user of it.
        /// </summary>
        public static readonly Formula tickerColumn = new Formula { label = "Ticker", format = "f@", type = Formula.eFormulatype.eHardCoded, formula = "Ticker" };
        public class Settings : INotifyPropertyChanged
        {
            public class BasedOn : INotifyPropertyChanged
            {
                private Identifier _source = null;
                /// <summary>
                /// Reads as null while type is eNone even though _source keeps its value, so
                /// switching the type back brings the old source back; the setter also raises
                /// hasReference and fullDescription because both are derived from the source.
                /// </summary>
                public Identifier source
                {
                    get
                    {
                        if (type == MERBasedOnType.eNone)
                            return null;

                        return _source;
                    }
                    set
                    {
                        _source = value;
                        NotifyPropertyChanged("source");
                        NotifyPropertyChanged("hasReference");
                        NotifyPropertyChanged("fullDescription");
                    }
                }
                /// <summary>
                /// Unfiltered view of _source that ignores type; it is kept out of JSON, so only
                /// the type-gated source is serialized.
                /// </summary>
                [Newtonsoft.Json.JsonIgnore]
                public Identifier rawsource
                {
                    get { return _source; }
                }
                private System.DateTime _asOf;
                [Newtonsoft.Json.JsonConverter(typeof(Newtonsoft.Json.Converters.IsoDateTimeConverter))]
                public System.DateTime? asOf
                {
                    get
                    {
                        if (this.type != MERBasedOnType.eAsOfDate)
                            return null;

                        return _asOf;
                    }
                    set
                    {
                        if (value is System.DateTime)
                        {
                            _asOf = (System.DateTime)value;
                        }
                        NotifyPropertyChanged("fullDescription");
                    }
                }
                [Newtonsoft.Json.JsonIgnore]
                public System.DateTime? asOfUI
                {
                    get { return _asOf; }
                    set
                    {
                        if (value is System.DateTime)
                        {
                            _asOf = (System.DateTime)value;
                        }
                        NotifyPropertyChanged("fullDescription");
                    }
                }
                private MERBasedOnType _type;
                /// <summary>
                /// Raising "type" lets Settings refresh its enablement flags; the readers of source
                /// and asOf also change what they return when this changes.
                /// </summary>
                public MERBasedOnType type
                {
                    get
                    {
                        return _type;
                    }
                    set
                    {
                        _type = value;
                        NotifyPropertyChanged("type");
                        NotifyPropertyChanged("fullDescription");
                    }
                }
                [Newtonsoft.Json.JsonIgnore]
                public bool hasReference
                {
                    get { return _source != null && _source.description.Length > 0; }
                }
                /// <summary>
                /// Copies the three backing fields directly, so no PropertyChanged is raised and
                /// listeners such as Settings do not refresh.
                /// </summary>
                public void Copy(BasedOn basedon)
                {
                    _source = basedon._source;
                    _asOf = basedon._asOf;
                    _type = basedon._type;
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
            private BasedOn _basedOn = new BasedOn();
            private Identifier _currency = new Identifier();
            private bool _showIndexLevel;
            private bool _useHistoricalConstituents;
            private ExcelOutput _excelOutput;
            private bool _transposed;
            /// <summary>
            /// Forwards only source and type changes of the BasedOn created with this object: each
            /// one raises basedOnIsEnabled, constituentDateIsEnabled and
            /// historicalConstituentsIsEnabled, while other names such as fullDescription return
            /// early and raise nothing.
            /// </summary>
            public Settings()
            {
                _basedOn.PropertyChanged += (o, e) =>
                {
                    switch (e.PropertyName)
                    {
                        case "source":
                        case "type":
                            NotifyPropertyChanged("basedOnIsEnabled");
                            break;
                        default:
                            return;
                    }
                    NotifyPropertyChanged("constituentDateIsEnabled");
                    NotifyPropertyChanged("historicalConstituentsIsEnabled");
                };
            }
            public BasedOn basedOn
            {
                get { return _basedOn; }
                set
                {
                    _basedOn = value;
                    NotifyPropertyChanged("basedOn");
                }
            }
            public Identifier currency
            {
                get { return _currency; }
                set
                {
                    _currency = value;
                    NotifyPropertyChanged("currency");
                }
            }
            public bool showIndexLevel
            {
                get { return _showIndexLevel; }
                set
                {
                    _showIndexLevel = value;
                    NotifyPropertyChanged("showIndexLevel");
                }
            }
            /// <summary>
            /// Also raises constituentDateIsEnabled, which is false whenever this is true.
            /// </summary>
            public bool useHistoricalConstituents
            {
                get { return _useHistoricalConstituents; }
                set
                {
                    _useHistoricalConstituents = value;
                    NotifyPropertyChanged("useHistoricalConstituents");
                    NotifyPropertyChanged("constituentDateIsEnabled");
                }
            }
            public ExcelOutput excelOutput
            {
                get { return _excelOutput; }
                set
                {
                    _excelOutput = value;
                    NotifyPropertyChanged("excelOutput");
                }
            }
            public bool transposed
            {
                get { return _transposed; }
                set
                {
                    _transposed = value;
                    NotifyPropertyChanged("transposed");
                }
            }
            /// <summary>
            /// fqlMode, xrptMode, chartMode and showInputs are plain auto-properties, so changes to
            /// them raise no notification.
            /// </summary>
            public eFQLMode fqlMode { get; set; }
            public int xrptMode { get; set; }
            public eChartMode chartMode { get; set; }
            public bool showInputs { get; set; }
            [Newtonsoft.Json.JsonIgnore]
            public bool constituentDateIsEnabled
            {
                get { return this.basedOn.type == MERBasedOnType.eAsOfDate && !useHistoricalConstituents && basedOn.source != null && basedOn.source.properties != null && (bool)(basedOn.source.properties["hasHistory"]) == true; }
            }
            [Newtonsoft.Json.JsonIgnore]
            public bool basedOnIsEnabled
            {
                get { return basedOn.source != null && basedOn.source.id != null && basedOn.source.id != ""; }
            }
            [Newtonsoft.Json.JsonIgnore]
            public bool historicalConstituentsIsEnabled
            {
                get { return this.basedOn.type == MERBasedOnType.eAsOfDate && basedOn.source != null && basedOn.source.properties != null && (bool)(basedOn.source.properties["hasHistoricalConstituents"]) == true; }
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
        /// <summary>
        /// LsRow and LsColumn are getter-only views of lists created with capacity 10; callers add
        /// and remove items in place, and no change notice is raised.
        /// </summary>
        public List<MERIdentifier> LsRow
        {
            get
            {
                return ls_row;
            }
        }
        public List<Formula> LsColumn
        {
            get
            {
                return ls_column;
            }
        }
        /// <summary>
        /// Replacing the whole Settings raises only "settings"; a view bound to inner members must
        /// subscribe to the new object's events.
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
        List<MERIdentifier> ls_row = new List<MERIdentifier>(10);
        List<Formula> ls_column = new List<Formula>(10);
        Settings _settings = new Settings();
        public OptMinibase() : base()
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
