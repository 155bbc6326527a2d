/*
 * Defines the typeahead item model, how it is read from JSON, and the view model behind an
 * identifier widget's popups. TAItem.ListFromJson reads the top-level LsTAItems array of a service
 * reply and deserializes each entry with Json.NET. During that step, DoubleJsonConverter handles
 * mktcap and the type setter derives the equity and series flags. IDWViewModel holds the widget's
 * popup states, visibilities, current item and item list. It raises PropertyChanged on each
 * property set so WPF bindings refresh.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using BelreVo.QRLib.UI;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.QRLib.UI.Controls
{
    internal class DoubleJsonConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType)
        {
            return objectType == typeof(double);
        }
        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            if (reader.ValueType == typeof(string))
                return double.NaN;

            return Convert.ToDouble(reader.Value);
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            if (double.IsNaN((double)value))
            {
                writer.WriteValue("");
            }
            else
            {
                writer.WriteValue((double)value);
            }
        }
    }

    internal class TAItem
    {
        /// <summary>
        /// Type codes: 10 and 20 mark equity items, and any value from 100 up marks a series.
        /// </summary>
        const int TYPEOBJR_COMPANY = 10;
        const int TYPEOBJR_SECURITY = 20;
        const int TYPEOBJR_EXOGENE = 100;

        private int _type;
        public int type
        {
            get
            {
                return _type;
            }
            // The flags are recomputed on each assignment. Type 20 gives isequity true and
            // isseries false, type 150 gives isseries true, and type 50 leaves both false.
            set
            {
                _type = value;
                isseries = value >= TYPEOBJR_EXOGENE;
                isequity = value == TYPEOBJR_COMPANY || value == TYPEOBJR_SECURITY;
            }
        }

        public string id { get; set; }

        public string idd { get; set; }

        public string name { get; set; }

        /// <summary>
        /// Read from and written to the JSON key "db".
        /// </summary>
        [JsonProperty("db")]
        public string database { get; set; }

        public string ticker { get; set; }

        public string region { get; set; }

        [Newtonsoft.Json.JsonConverter(typeof(DoubleJsonConverter))]
        public double mktcap { get; set; }

        public bool isindex { get; set; }

        // identifier to display
        [JsonIgnore]
        public string iddisplayed
        {
            // Falls back to id when idd is absent or empty, so items without a display form still
            // show their id.
            get { return string.IsNullOrEmpty(idd) ? id : idd; }
        }

        /// <summary>
        /// Ignored by JSON, so after deserialization this flag and isequity come only from the type
        /// setter. Their public setters can overwrite them afterwards, until type is set again.
        /// </summary>
        [JsonIgnore]
        public bool isseries { get; set; }

        [JsonIgnore]
        public bool isequity { get; set; }

        [JsonIgnore]
        public Visibility equityPopupItemVisibility
        {
            get
            {
                // Collapsed rather than Hidden, so the popup entry of a non-equity item takes no
                // space.
                return isequity ? Visibility.Visible : Visibility.Collapsed;
            }
        }

        [JsonIgnore]
        public Visibility indexPopupItemVisibility
        {
            get
            {
                return isindex ? Visibility.Visible : Visibility.Collapsed;
            }
        }

        /// <summary>
        /// True when either of the two popup entries above would be visible.
        /// </summary>
        [JsonIgnore]
        public bool hasSubPopupMenu
        {
            get
            {
                return isindex || isequity;
            }
        }
        /// <summary>
        /// Not part of JSON reading. Left unassigned, it holds Visibility.Visible, the enum's zero
        /// value.
        /// </summary>
        [JsonIgnore]
        public Visibility swapContentVisibility { get; set; }

        /// <summary>
        /// Left out of serialized output when null.
        /// </summary>
        [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
        public IDictionary<string, object> properties { get; set; }

        static public List<TAItem> ListFromJson(string jsonString)
        {
            // An empty reply yields null rather than an empty list, and Fetch checks for that
            // null. Text that is not a JSON object makes JObject.Parse throw.
            if (jsonString == "")
                return null;

            var jobj = JObject.Parse(jsonString);
            if (jobj == null)
                return null;

            // Only a top-level property named LsTAItems is read, and its absence gives null.
            var tok = jobj.SelectToken("LsTAItems");
            if (tok == null)
                return null;

            return JsonConvert.DeserializeObject<List<TAItem>>(tok.ToString());
        }
    }

    internal class IDWViewModel : System.ComponentModel.INotifyPropertyChanged
    {
        private string _tooltip;
        private bool _popupTypeaheadOpen;
        private bool _popupLRUOpen;
        private bool _popupToolsOpen;
        private Visibility _buttonToolsVisibility;
        private Visibility _listboxitemSwapContentVisibility;
        private Visibility _listboxitemListIndexVisibility;
        private Visibility _listboxitemPALookupVisibility;
        private Visibility _popupPeersModeVisibility;
        private Visibility _buttonClearVisibility;
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        protected virtual void OnPropertyChanged(string propertyName)
        {
            // The handler is copied to a local before the null check, so a subscriber removed
            // between the check and the call cannot cause a null invocation.
            System.ComponentModel.PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null)
            {
                var e = new System.ComponentModel.PropertyChangedEventArgs(propertyName);
                handler(this, e);
            }
        }
        public string tooltip
        {
            get
            {
                return this._tooltip;
            }
            // Every setter in this class raises PropertyChanged even when the new value equals the
            // old one.
            set
            {
                this._tooltip = value;
                OnPropertyChanged("tooltip");
            }
        }

        public bool popupTypeaheadOpen
        {
            get
            {
                return this._popupTypeaheadOpen;
            }
            set
            {
                this._popupTypeaheadOpen = value;
                OnPropertyChanged("popupTypeaheadOpen");
            }
        }

        public bool popupLRUOpen
        {
            get
            {
                return this._popupLRUOpen;
            }
            set
            {
                this._popupLRUOpen = value;
                OnPropertyChanged("popupLRUOpen");
            }
        }

        public bool popupToolsOpen
        {
            get
            {
                return this._popupToolsOpen;
            }
            set
            {
                this._popupToolsOpen = value;
                OnPropertyChanged("popupToolsOpen");
            }
        }

        public Visibility buttonToolsVisibility
        {
            get
            {
                return this._buttonToolsVisibility;
            }
            set
            {
                this._buttonToolsVisibility = value;
                OnPropertyChanged("buttonToolsVisibility");
            }
        }

        public Visibility listboxitemSwapContentVisibility
        {
            get
            {
                return this._listboxitemSwapContentVisibility;
            }
            set
            {
                this._listboxitemSwapContentVisibility = value;
                OnPropertyChanged("listboxitemSwapContentVisibility");
            }
        }

        public Visibility listboxitemListIndexVisibility
        {
            get
            {
                return this._listboxitemListIndexVisibility;
            }
            set
            {
                this._listboxitemListIndexVisibility = value;
                OnPropertyChanged("listboxitemListIndexVisibility");
            }
        }

        public Visibility listboxitemPALookupVisibility
        {
            get
            {
                return this._listboxitemPALookupVisibility;
            }
            set
            {
                this._listboxitemPALookupVisibility = value;
                OnPropertyChanged("listboxitemPALookupVisibility");
            }
        }

        public Visibility popupPeersModeVisibility
        {
            get
            {
                return this._popupPeersModeVisibility;
            }
            set
            {
                this._popupPeersModeVisibility = value;
                OnPropertyChanged("popupPeersModeVisibility");
            }
        }

        public Visibility buttonClearVisibility
        {
            get
            {
                return this._buttonClearVisibility;
            }
            set
            {
                this._buttonClearVisibility = value;
                OnPropertyChanged("buttonClearVisibility");
            }
        }

        /// <summary>
        /// Public field: writing it directly skips the notification that the TAItem setter raises.
        /// </summary>
        public TAItem _taitem;
        public TAItem TAItem
        {
            get
            {
                return this._taitem;
            }
            set
            {
                this._taitem = value;
                // The change is raised under the property name TAItem, so a binding on TAItem is
                // notified by this setter.
                OnPropertyChanged("TAItem");
            }
        }
        /// <summary>
        /// Bindings follow additions and removals through the collection's own events. The LsTAItem
        /// setter itself raises no PropertyChanged.
        /// </summary>
        System.Collections.ObjectModel.ObservableCollection<TAItem> _lsTAItem = new System.Collections.ObjectModel.ObservableCollection<TAItem>();
        public System.Collections.ObjectModel.ObservableCollection<TAItem> LsTAItem
        {
            get
            {
                return this._lsTAItem;
            }
            set
            {
                this._lsTAItem = value;
            }
        }

        public IDWViewModel()
        {
        }
    }
}
