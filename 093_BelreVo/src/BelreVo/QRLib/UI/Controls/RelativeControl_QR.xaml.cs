/*
 * Shows a "Relative To" identifier picker, visible only when the assigned Settings has hasRelative
 * set, and tracks the TAItem matching the chosen identifier. The item comes either from the
 * embedded _IdWidget's events or, when CurrentIdentifier is set, from a static cache. On a cache
 * miss, the cache sends a "typeahead" request through FdsXlc.FctCommand. Every item the control
 * learns of goes into that cache, which all instances share.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using QuickReportUI;

namespace BelreVo.QRLib.UI.Controls
{
    /// <summary>
    /// Interaction logic for RelativeControl.xaml
    /// </summary>
    internal partial class RelativeControlQR : UserControl
    {
        public class Settings
        {
            public bool hasRelative { get; set; }

            public Dictionary<string, string> idWidgetArgs { get; set; }
        };
        /// <summary>
        /// Starts with hasRelative false, so the control stays collapsed until settings are
        /// assigned.
        /// </summary>
        private Settings _settings = new Settings();

        public Settings settings
        {
            get { return _settings; }
            set
            {
                _settings = value;
                // Assigning null stores it but leaves the visibility and widget arguments as they
                // were.
                if (_settings == null)
                    return;

                this.UpdateUI();
            }
        }

        public void UpdateUI()
        {
            this.Visibility = _settings != null && _settings.hasRelative ? Visibility.Visible : Visibility.Collapsed;
            if (_IdWidget != null && _settings != null && _settings.idWidgetArgs != null)
                _IdWidget.SetArgs(_settings.idWidgetArgs);
        }

        public string CurrentIdentifier
        {
            set
            {
                _IdWidget.SetText(value);
                // The widget shows the raw value while the lookup may call the service. An empty
                // value yields null, which the TAItem getter turns into the empty item.
                this.TAItem = TAItemFromIdentifier.Get(value);
            }
        }

        private class TAItemFromIdentifier
        {
            static private List<TAItem> lsCache = new List<TAItem>();

            static private TAItem Fetch(string identifier)
            {
                IdWidgetQR.Flag cf = new IdWidgetQR.Flag();
                cf.pattern = identifier;
                cf.cipat = "";

                BelreVo.QRLib.Service.Options options = new BelreVo.QRLib.Service.Options();
                options.keyword = "typeahead";
                options.flag = cf;

                string inputstr = Newtonsoft.Json.JsonConvert.SerializeObject(options);

                string outputstr = "";
                BelreVo.QRLib.Service.FdsXlc.FctCommand(inputstr, ref outputstr);

                var taitems = TAItem.ListFromJson(outputstr);
                // The reply must hold at least two items. The one at index 1 is used and cached,
                // and a shorter or missing list returns null without caching anything.
                if (taitems == null || taitems.Count < 2)
                    return null;

                var item = taitems[1];
                Add(item);
                return item;
            }

            static public TAItem Get(string identifier)
            {
                if (identifier == "")
                    return null;

                TAItem item = lsCache.Find(t => t.id == identifier);
                if (item != null)
                    return item;

                return Fetch(identifier);
            }

            static public void Add(TAItem newtaitem)
            {
                // Keeps one entry per id, so a later item with the same id does not replace the
                // cached one.
                TAItem item = lsCache.Find(t => t.id == newtaitem.id);
                if (item == null)
                    lsCache.Add(newtaitem);
            }
        }

        private TAItem _taitem;
        public TAItem TAItem
        {
            get
            {
                // Callers never get null. Without hasRelative, or with no item, the shared empty
                // item with blank id and name is returned.
                if (settings == null || !settings.hasRelative)
                    return _taitemEmpty;

                return _taitem ?? _taitemEmpty;
            }
            private set
            {
                _taitem = value;
            }
        }

        private TAItem _taitemEmpty = new TAItem { id = "", name = "" };

        public RelativeControlQR()
        {
            InitializeComponent();
            _IdWidget.buttonClear.ToolTip = "Remove 'Relative To' Identifier";
            _IdWidget.SetHintText("Type here to select an Identifier");

            // listen for events on the idw...
            _IdWidget.IDWEventRaised += (o, e) =>
            {
                // change the Identifier...
                switch (e.Op)
                {
                    case IdWidgetQR.IDWEventArgs.Operation.AddItem:
                    case IdWidgetQR.IDWEventArgs.Operation.SwapContent:
                        // The widget's item is cached so that a later CurrentIdentifier set to the
                        // same id finds it without a service call. Operations not listed here are
                        // ignored.
                        _taitem = e.TAItem;
                        TAItemFromIdentifier.Add(_taitem);
                        _IdWidget.SetText(_taitem.id);
                        break;

                    case IdWidgetQR.IDWEventArgs.Operation.ClearAll:
                        _taitem = null;
                        _IdWidget.SetText("");
                        break;
                }
            };

            UpdateUI();
        }

        public void SetArgs(Dictionary<string, string> args)
        {
            _IdWidget.SetArgs(args);
        }
    }
}
