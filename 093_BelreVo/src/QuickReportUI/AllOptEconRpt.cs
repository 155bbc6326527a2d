/*
 * Holds the choices the economic report dialog may offer, and reconciles the linked OptEconRpt
 * selections with them: frequencies, formats per frequency and nominal flag, currency, and which
 * checkboxes exist. The Init methods fill the bound collections LsFrequency and LsFormat. They
 * replace or default the selected frequency, format and currency, and switch an option off when
 * its source list is empty. UpdateLsFormat rebuilds the format list each time OptEconRpt's
 * frequency or nominal setter calls UpdateLsFormatEvent. optEconRpt must be assigned before any
 * Init or update method runs, because they all dereference it.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using BelreVo.QRLib.Data;
using BelreVo.QRLib.Report;
using System.ComponentModel;
using System.Collections.ObjectModel;
using BelreVo.QRLib.Service;
using System.Windows.Threading;
using Newtonsoft.Json;
using QuickReportUI.ECONRPT;

namespace QuickReportUI
{
    internal class AllOptEconRpt : INotifyPropertyChanged
    {
        /// <summary>
        /// Link to the option object whose selections are adjusted here; excluded from JSON and
        /// assigned by the dialog after the fetch.
        /// </summary>
        [JsonIgnore]
        public OptEconRpt optEconRpt { get; set; }

        [JsonIgnore]
        private string _strTitle;
        public string strTitle
        {
            get
            {
                return _strTitle;
            }
            set
            {
                _strTitle = value;
                NotifyPropertyChanged("strTitle");
            }
        }

        private bool _bHasSeasAdj;
        public bool bHasSeasAdj
        {
            get
            {
                return _bHasSeasAdj;
            }
            set
            {
                _bHasSeasAdj = value;
                NotifyPropertyChanged("bHasSeasAdj");
            }
        }

        private bool _bHasNominal;
        public bool bHasNominal
        {
            get
            {
                return _bHasNominal;
            }
            set
            {
                _bHasNominal = value;
                NotifyPropertyChanged("bHasNominal");
            }
        }

        private bool _bHasFrequency;
        public bool bHasFrequency
        {
            get
            {
                return _bHasFrequency;
            }
            set
            {
                _bHasFrequency = value;
                NotifyPropertyChanged("bHasFrequency");
            }
        }
        

        private bool _bHasFormat;
        public bool bHasFormat
        {
            get
            {
                return _bHasFormat;
            }
            set
            {
                _bHasFormat = value;
                NotifyPropertyChanged("bHasFormat");
            }
        }
        
        /// <summary>
        /// Source list for LsFrequency; it raises no change notification, so later edits reach the
        /// dialog only through InitLsFrequency.
        /// </summary>
        private List<Identifier> _ls_idFrequency = new List<Identifier>();
        public List<Identifier> ls_idFrequency
        {
            get
            {
                return _ls_idFrequency;
            }
            set
            {
                _ls_idFrequency = value;
            }
        }

        /// <summary>
        /// Format table: each entry pairs a frequency id and a nominal flag with its format
        /// identifiers, and UpdateLsFormat filters entries on both.
        /// </summary>
        private List<EconFormat> _ls_econformat = new List<EconFormat>();
        public List<EconFormat> ls_econformat
        {
            get
            {
                return _ls_econformat;
            }
            set
            {
                _ls_econformat = value;
            }
        }


        private PeriodSlice _periodRadio;
        public PeriodSlice periodRadio
        {
            get
            {
                return _periodRadio;
            }
            set
            {
                _periodRadio = value;
                NotifyPropertyChanged("periodRadio");
            }
        }

        private bool _bIsKeyIndicator;
        public bool bIsKeyIndicator
        {
            get
            {
                return _bIsKeyIndicator;
            }
            set
            {
                _bIsKeyIndicator = value;
            }
        }

        private bool _bHasCurrency;
        public bool bHasCurrency
        {
            get
            {
                return _bHasCurrency;
            }
            set
            {
                _bHasCurrency = value;
            }
        }

        /// <summary>
        /// Only its id is used, matched against the repository currencies in InitCurrency.
        /// </summary>
        Identifier _idDefaultCurrency = new Identifier();
        public Identifier idDefaultCurrency
        {
            get { return _idDefaultCurrency; }
            set { _idDefaultCurrency = value; }
        }

        /// <summary>
        /// Stays null until InitLsFormat creates it, and UpdateLsFormat returns early while it is
        /// null, so frequency or nominal changes made before that leave formats alone.
        /// </summary>
        private ObservableCollection<Identifier> _ls_format;
        [JsonIgnore]
        public ObservableCollection<Identifier> LsFormat { get { return _ls_format; } }

        private ObservableCollection<Identifier> _ls_frequency;
        [JsonIgnore]
        public ObservableCollection<Identifier> LsFrequency { get { return _ls_frequency; } }

        public event PropertyChangedEventHandler PropertyChanged;
        private void NotifyPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        /// <summary>
        /// Appends every identifier and adjusts the selected format. Outside init, the first item
        /// always becomes the selection, so a frequency change resets the format. During init, the
        /// saved selection is replaced only if its id or name is empty, so a saved format survives
        /// reopening.
        /// </summary>
        private void AddValuesToLsFormat(List<Identifier> lsIdFormat, ObservableCollection<Identifier> _ls_format, bool bIsInit)
        {
            for (int i = 0; i < lsIdFormat.Count; i++)
            {
                if (i == 0 && !bIsInit)
                    optEconRpt.idFormat = lsIdFormat.ElementAt(i);
                else
                {
                    if (string.IsNullOrEmpty(optEconRpt.idFormat.id) || string.IsNullOrEmpty(optEconRpt.idFormat.name))
                        optEconRpt.idFormat = lsIdFormat.ElementAt(i);
                }
                _ls_format.Add(lsIdFormat.ElementAt(i));
            }
        }

        /// <summary>
        /// Clears and refills LsFormat from every format entry whose id equals the current
        /// frequency id. When nominal is offered, only entries whose bIsNominal equals
        /// optEconRpt.bNominal count. The Clear keeps repeated calls from piling up duplicates;
        /// several matching entries are concatenated.
        /// </summary>
        private void UpdateLsFormat(bool bIsInit = false)
        {
            if (_ls_format == null)
                return;
            _ls_format.Clear();
            for(int i = 0; i < ls_econformat.Count; ++i)
            {
                if (ls_econformat.ElementAt(i).id == optEconRpt.idFrequency.id)
                {
                    if (bHasNominal == false)
                    {
                        AddValuesToLsFormat(ls_econformat.ElementAt(i).lsIdentifier, _ls_format, bIsInit);
                    }
                    else
                    {
                        if (optEconRpt.bNominal == ls_econformat.ElementAt(i).bIsNominal)
                            AddValuesToLsFormat(ls_econformat.ElementAt(i).lsIdentifier, _ls_format, bIsInit);
                    }
                }
            }
        }

        public void UpdateLsFormatEvent()
        {
            UpdateLsFormat(false);
        }

        /// <summary>
        /// Must run after InitLsFrequency and InitCheckBox, because the filter reads the selected
        /// frequency and bNominal.
        /// </summary>
        public void InitLsFormat()
        {
            if (!bHasFormat)
                return;
            if (ls_econformat != null && ls_econformat.Count > 0)
            {
                _ls_format = new ObservableCollection<Identifier>();
                UpdateLsFormat(true);
                // Swaps the selection for the collection's own instance with the same id, so the
                // selected object comes from LsFormat itself.
                for (int i = 0; i < _ls_format.Count; ++i)
                {
                    if (_ls_format.ElementAt(i).id == optEconRpt.idFormat.id)
                    {
                        optEconRpt.idFormat = _ls_format.ElementAt(i);
                        break;
                    }
                }
            }
            else
            {
                // An empty or null format table switches the format option off.
                bHasFormat = false;
            }
        }

        public void InitLsFrequency()
        {
            if (!bHasFrequency)
                return;
            if (ls_idFrequency != null && ls_idFrequency.Count > 0)
            {
                _ls_frequency = new ObservableCollection<Identifier>(ls_idFrequency);
                // A missing frequency id or name falls back to the first listed frequency; this
                // setter call also fires UpdateLsFormatEvent, which does nothing while _ls_format
                // is still null.
                if (string.IsNullOrEmpty(optEconRpt.idFrequency.id) || string.IsNullOrEmpty(optEconRpt.idFrequency.name))
                {
                    /* Set default frequency if there is no frequency yet */
                    optEconRpt.idFrequency = ls_idFrequency.ElementAt(0);
                }
                else
                {
                    /* Go through the list of frequencies and get the right one */
                    bool bIdFrequencyFound = false;
                    // Swaps the saved frequency for the list instance with the same id, and falls
                    // back to the first entry when that id is no longer offered.
                    for (int i = 0; i < _ls_frequency.Count; ++i)
                    {
                        if (_ls_frequency.ElementAt(i).id == optEconRpt.idFrequency.id)
                        {
                            bIdFrequencyFound = true;
                            optEconRpt.idFrequency = _ls_frequency.ElementAt(i);
                            break;
                        }
                    }
                    if (!bIdFrequencyFound)
                    optEconRpt.idFrequency = _ls_frequency.ElementAt(0);
                }
            }
            else
            {
                bHasFrequency = false;
            }
        }

        /// <summary>
        /// Forces an unavailable option to false, so a saved true value cannot reach the report.
        /// Setting bNominal also triggers a format rebuild.
        /// </summary>
        public void InitCheckBox()
        {
            if (!bHasSeasAdj)
                optEconRpt.bSeasonAdj = false;
            if (!bHasNominal)
                optEconRpt.bNominal = false;
        }

        public void InitCurrency()
        {
            if (!bHasCurrency)
            {
                // Clears id and name on the existing Identifier object rather than replacing it.
                optEconRpt.idCurrency.id = null;
                optEconRpt.idCurrency.name = null;
                return;
            }

            // With no repository list, the current currency is left as it is. Otherwise the entry
            // whose id equals the default id is chosen, and if none matches, the first entry is
            // used.
            if (Repository.Instance.LsCurrency == null)
                return;
            else
            {
                foreach (Identifier id in Repository.Instance.LsCurrency)
                {
                    if (id.id.Equals(idDefaultCurrency.id))
                    {
                        optEconRpt.idCurrency = id;
                        return;
                    }
                }
                optEconRpt.idCurrency = Repository.Instance.LsCurrency.ElementAt(0);
            }
        }
    }
}
