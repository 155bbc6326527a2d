/*
 * Saved options for the economic report: period slice, frequency, format, nominal and seasonal
 * flags, year range and currency, all serialised with JSON except the link to AllOptEconRpt.
 * Changing frequency or nominal rebuilds the offered formats through that link. The year setters
 * validate through Period and ignore invalid input. bIsKeyIndicator and bHasCurrency are stored on
 * AllOptEconRpt rather than here.
 */
using System;

using BelreVo.QRLib.Data;
using BelreVo.QRLib.Report;
using System.ComponentModel;
using Newtonsoft.Json;

namespace QuickReportUI
{
    internal class OptEconRpt : ReportOpt, INotifyPropertyChanged
    {
        [JsonIgnore]
        public AllOptEconRpt allOptEconRpt { get; set; }

        private PeriodSlice _periodSelected;
        public PeriodSlice periodSelected
        {
            get { return _periodSelected; }
            set
            {
                _periodSelected = value;
                NotifyPropertyChanged("periodSelected");
            }
        }

        private Identifier _idFrequency = new Identifier();
        public Identifier idFrequency
        {
            get { return _idFrequency; }
            set
            {
                _idFrequency = value;
                NotifyPropertyChanged("idFrequency");
                // The dialog sets the link only after the fetch, so earlier assignments just store
                // the value.
                if (allOptEconRpt != null)
                    allOptEconRpt.UpdateLsFormatEvent();
            }
        }

        Identifier _format = new Identifier();
        public Identifier idFormat
        {
            get { return _format; }
            set
            {
                _format = value;
                NotifyPropertyChanged("idFormat");
            }
        }

        private bool _bNominal;
        public bool bNominal
        {
            get
            {
                return _bNominal;
            }
            set
            {
                _bNominal = value;
                NotifyPropertyChanged("bNominal");
                if (allOptEconRpt != null)
                    allOptEconRpt.UpdateLsFormatEvent();
            }
        }

        private bool _bSeasonAdj;
        public bool bSeasonAdj
        {
            get { return _bSeasonAdj; }
            set
            {
                _bSeasonAdj = value;
                NotifyPropertyChanged("bSeasonAdj");
            }
        }

        private int _periodFrom;
        public int periodFrom
        {
            get { return _periodFrom; }
            set
            {
                // An invalid Period returns early: the old value stays and no notification is
                // sent. A valid one is stored as Period's string form parsed back to an int.
                Period period_ = new Period(value.ToString());
                if (period_.IsInvalid()) return;
                _periodFrom = Convert.ToInt32(period_.AsString());
                NotifyPropertyChanged("periodFrom");
            }
        }

        private int _periodTo;
        public int periodTo
        {
            get { return _periodTo; }
            set
            {
                Period period_ = new Period(value.ToString());
                if (period_.IsInvalid()) return;
                _periodTo = Convert.ToInt32(period_.AsString());
                NotifyPropertyChanged("periodTo");
            }
        }

        public bool bIsKeyIndicator
        {
            // The getter requires allOptEconRpt to be set; the setter drops the value when the
            // link is missing. bHasCurrency below behaves the same way.
            get { return allOptEconRpt.bIsKeyIndicator; }
            set
            {
                if (allOptEconRpt != null)
                    allOptEconRpt.bIsKeyIndicator = value;
            }
        }

        /// <summary>
        /// Computed inverse of bIsKeyIndicator, never stored and excluded from JSON.
        /// </summary>
        [JsonIgnore]
        public bool bNoKeyIndicator { get { return !allOptEconRpt.bIsKeyIndicator; }}

        public bool bHasCurrency
        {
            get { return allOptEconRpt.bHasCurrency; }
            set
            {
                if (allOptEconRpt != null)
                    allOptEconRpt.bHasCurrency = value;
            }
        }

        /// <summary>
        /// Raises no notification; InitCurrency either clears this object's fields in place or
        /// replaces it with a repository entry.
        /// </summary>
        Identifier _idCurrency = new Identifier();
        public Identifier idCurrency
        {
            get { return _idCurrency; }
            set { _idCurrency = value; }
        }

        public event PropertyChangedEventHandler PropertyChanged;
        private void NotifyPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }
    }
}
