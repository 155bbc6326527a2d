/*
 * Hosts the MER dialog window. It builds an MER_ViewModel from an OptMinibase, wires the formula
 * bar, the column and line lists and the reference widget to it, and turns each widget event into
 * a view-model call on MERIdentifier wrappers. Two helpers send a single "qr_query" action to the
 * remote function service picked by the service type, then read the first result: one returns an
 * index's constituents, the other a single item property. When the settings' "transposed" property
 * changes, the dialog swaps the ItemsSource bindings of the two lists and has the view model
 * refill them. A converter maps an ExcelOutput value to a bool for bound controls.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Documents;
using System.Windows.Markup;
using BelreVo.QRLib.UI;
using BelreVo.QRLib.UI.Controls;
using System.Globalization;
using Microsoft.Windows.Controls;
using System.ComponentModel;
using BelreVo.QRLib.Service;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;
using BelreVo.QRLib.Data;
using BelreVo.QRLib;


namespace QuickReportUI
{
    /// <summary>
    /// Logique d'interaction pour MER_dialog.xaml
    /// </summary>
    partial class MER_dialog : Window
    {
        /// <summary>
        /// Returns null whenever DataContext is not an MER_ViewModel, as after the parameterless
        /// constructor, where Initialize stops before DataContext is set.
        /// </summary>
        internal MER_ViewModel MER_ViewModel
        {
            get { return DataContext as MER_ViewModel; }
        }

        /// <summary> ctor </summary>
        public MER_dialog()
        {
            InitializeComponent();
            // A null minibase makes Initialize return at once, so this window gets no view model
            // and no event handlers.
            Initialize(null, null, null);
        }

        public MER_dialog(OptMinibase optminibase_, BelreVo.QRLib.Report.InvokeMode invokeMode, WidgetControllerSettings controllersettings)
        {
            InitializeComponent();
            Initialize(optminibase_, invokeMode, controllersettings);
        }

        void Initialize(OptMinibase optminibase_, BelreVo.QRLib.Report.InvokeMode invokeMode, WidgetControllerSettings controllersettings_)
        {
            // The FQL mode from the minibase settings is written into the controller settings
            // before the formula bar receives them. This requires a non-null controllersettings_
            // whenever optminibase_ has settings.
            if (optminibase_ != null && optminibase_.settings != null)
                controllersettings_.Mode = FQLModeTools.FQLModeToWidgetMode(optminibase_.settings.fqlMode);
            if (optminibase_ == null)
                return;
            // The formula bar and the AddPeersAsIndex name lookup share this one set of remote
            // parameters.
            BelreVo.QRLib.Service.RemoteFctParams remotefctparams = new BelreVo.QRLib.Service.RemoteFctParams(optminibase_.usefuelservice);
            
            formulaBar.Initialize(this, controllersettings_, "MER_externalArguments", new List<string>() { "currency" }, remotefctparams, "MER_referencelookup", "");

            dldToCtrl.Init(optminibase_);

            // Lookup arguments come from the "MER_idlookup" config entry; when it is absent, the
            // "{}" default gives an empty dictionary.
            reference.SetArgs(JsonConvert.DeserializeObject<Dictionary<string, string>>(Repository.Instance.GetConfig("MER_idlookup", "{}")));

            // The view model takes formulaBar, so the bar must be initialized before this line.
            var mervm = new MER_ViewModel(optminibase_, invokeMode, formulaBar);
            // Loading is deferred until the window's Loaded event, not done during construction.
            Loaded += (o, e) => { mervm.Load(optminibase_); };
            formulaBar.InitInterface(mervm, merColumns, merLines);
            // Key presses in either list go to the view model, which handles identifier deletion.
            merColumns.KeyDown += mervm.DeleteIdentifier;
            merLines.KeyDown += mervm.DeleteIdentifier;
            DataContext = mervm;

            // On closing, the view model is torn down first and the formula bar is disposed after
            // it.
            Closing += WindowClosing;

            reference.IDWEventRaised += (o, e) =>
            {
                switch (e.Op)
                {
                    case IdWidgetQR.IDWEventArgs.Operation.AddItem:
                        mervm.AddItem(new MERIdentifier(e.TAItem), this);
                        break;

                    case IdWidgetQR.IDWEventArgs.Operation.AddContent:
                        mervm.AddReference(new MERIdentifier(e.TAItem), this);
                        break;

                    case IdWidgetQR.IDWEventArgs.Operation.SwapContent:
                        mervm.SetReference(new MERIdentifier(e.TAItem), this);
                        break;

                    // Builds a composite id from the item id, so item "X" gives "INDEX:COMPS_X".
                    // It then fetches that id's name and adds nothing when Identifier.IsValid
                    // rejects the result.
                    case IdWidgetQR.IDWEventArgs.Operation.AddPeersAsIndex:
                        Identifier compidws_ = new Identifier() { id = "INDEX:COMPS_" + e.TAItem.id };
                        compidws_ = TAItemProperty.Fetch(ref compidws_, "name", remotefctparams);
                        if (!Identifier.IsValid(compidws_))
                            break;

                        MERIdentifier taitem = new MERIdentifier(compidws_, false);
                        mervm.AddItem(taitem, this);
                        break;

                    // Unlike the index case, this adds the composite id directly as a reference,
                    // without a name lookup or validity check.
                    case IdWidgetQR.IDWEventArgs.Operation.AddPeersConstituents:
                        Identifier compidws__ = new Identifier() { id = "INDEX:COMPS_" + e.TAItem.id };
                        mervm.AddReference(new MERIdentifier(compidws__, false), this);
                        break;

                    case IdWidgetQR.IDWEventArgs.Operation.AddList:
                        // The list is presized to the event's item count; each wrapped TAItem
                        // keeps its own isindex flag.
                        List<MERIdentifier> lsidentifiers = new List<MERIdentifier>(e.LsTAItem.Count);
                        foreach (var item in e.LsTAItem)
                        {
                            lsidentifiers.Add(new MERIdentifier(item));
                        }
                        mervm.AddList(lsidentifiers, this);
                        break;

                    case IdWidgetQR.IDWEventArgs.Operation.ClearAll:
                        // Clearing sets the reference to null instead of removing items one by
                        // one.
                        mervm.SetReference(null, this);
                        break;
                }
            };

            // transposed binding change stuff
            optminibase_.settings.PropertyChanged += TransposedPropertyChanged;
        }

        private void OnBaseChange(object sender, RoutedEventArgs e)
        {
            // Re-applies the current basedOn raw source as the reference, so the view model
            // rebuilds from the newly chosen base.
            MER_ViewModel.SetReference(MER_ViewModel.settings.basedOn.rawsource, this);
        }
        private void OnBaseSizeChange(object sender, SizeChangedEventArgs e)
        {
            MER_ViewModel.SetRBBasedOnInfo(sender as RadioButton);
        }

        private void OnShowIndexLevelChange(object sender, RoutedEventArgs e)
        {
            // Index-level display is recomputed against the same basedOn raw source that a base
            // change uses.
            MER_ViewModel.AdaptIndexLevel(MER_ViewModel.settings.basedOn.rawsource, this);
        }

        private void WindowClosing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            this.MER_ViewModel.OnUniniDlg();
            formulaBar.Dispose();
        }

        private void TransposedPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Other settings changes are ignored; only the "transposed" property triggers the
            // swap.
            if (e.PropertyName != "transposed")
                return;

            // get cols and lines items sources
            Binding binding_cols = BindingOperations.GetBinding(merColumns, ItemsControl.ItemsSourceProperty);
            Binding binding_lines = BindingOperations.GetBinding(merLines, ItemsControl.ItemsSourceProperty);

            // datacontext is already switched so no need to swap content
            merColumns.SetBinding(ItemsControl.ItemsSourceProperty, binding_lines);
            merLines.SetBinding(ItemsControl.ItemsSourceProperty, binding_cols);

            // Once the bindings are swapped, the columns are refilled before the identifiers are
            // padded.
            MER_ViewModel.FillLsColumns();
            MER_ViewModel.PadLsIdentifiers();
        }
    }

    class Constituents
    {
        private class Request
        {
            public Identifier id;
            [JsonConverter(typeof(IsoDateTimeConverter))]
            public DateTime? date;
            public bool useHistoricalConstituents;
        }

        /// <summary>
        /// Returns null when the response has no parsed JSON or no "result[0].value" token. When
        /// "result[0].properties" is present, it is first written into the caller's id through the
        /// ref parameter, even if no value follows.
        /// </summary>
        public static List<Identifier> Fetch(ref Identifier id, DateTime? date, bool useHistoricalConstituents, BelreVo.QRLib.Service.RemoteFctParams remotefctparams)
        {
            var query = new BelreVo.QRLib.Service.Query();
            query.Add(new BelreVo.QRLib.Service.Action
            {
                action = "qr_query",
                parameters = new Parameters(new Request
                {
                    id = id,
                    date = date,
                    useHistoricalConstituents = useHistoricalConstituents
                }, "GETCONSTITUENTS")
            });
            var res = BelreVo.QRLib.Service.RemoteFctCommandFactory
                .RemoteFctService(remotefctparams.serviceType)
                .Execute(query);

            if (res.parsedJson == null)
                return null;

            // HACK: deserialize properties aparently
            var props = res.parsedJson.SelectToken("result[0].properties");
            // Properties are applied only when the token exists; otherwise id.properties keeps its
            // earlier contents.
            if (props != null)
                id.properties = JsonConvert.DeserializeObject<IDictionary<string, object>>(props.ToString());

            var result = res.parsedJson.SelectToken("result[0].value");
            if (result == null)
                return null;

            // The value array is turned into a fresh list of identifiers, separate from the id
            // passed in.
            return JsonConvert.DeserializeObject<List<Identifier>>(result.ToString());
        }
    }

    class TAItemProperty
    {
        private class Request
        {
            public Identifier id;
            public string property;
        }

        /// <summary>
        /// Reads only the first element of the first result's value array and returns it as a new
        /// Identifier. Returns null when either the parsed JSON or that token is missing; the ref
        /// id is sent but never reassigned here.
        /// </summary>
        public static Identifier Fetch(ref Identifier id, string property, BelreVo.QRLib.Service.RemoteFctParams remotefctparams)
        {
            var query = new BelreVo.QRLib.Service.Query();
            query.Add(new BelreVo.QRLib.Service.Action
            {
                action = "qr_query",
                parameters = new Parameters(new Request
                {
                    id = id,
                    property = property
                }, "GETTAITEMPROPERTY")
            });
            var res = BelreVo.QRLib.Service.RemoteFctCommandFactory
                .RemoteFctService(remotefctparams.serviceType)
                .Execute(query);

            if (res.parsedJson == null)
                return null;

            var result = res.parsedJson.SelectToken("result[0].value[0]");
            if (result == null)
                return null;

            return JsonConvert.DeserializeObject<Identifier>(result.ToString());
        }
    }

    /// <summary> helper class </summary>
    /// see http://stackoverflow.com/questions/1187021/does-wpf-support-a-checkbox-with-three-options-similar-to-message-box-how-to-im
    [ValueConversion(typeof(ExcelOutput), typeof(bool))]
    class ExcelOutputToBoolConverter : IValueConverter
    {
        /// <summary>
        /// When true, Convert reports a match as false, and ConvertBack writes the parameter only
        /// when it receives false.
        /// </summary>
        public bool Inverse { get; set; }

        public object Convert(object value, Type targetType,
            object parameter, System.Globalization.CultureInfo culture)
        {
            // Both sides become nullable ExcelOutput, and a non-ExcelOutput value or parameter
            // turns into null. Two nulls compare equal, so result is true; a value and parameter
            // both set to the same member also give true.
            bool result = (value as ExcelOutput?) == (parameter as ExcelOutput?);
            if (Inverse)
                result = !result;
            return result;
        }

        public object ConvertBack(object value, Type targetType,
            object parameter, System.Globalization.CultureInfo culture)
        {
            // Only a control that stands for the parameter (checked, or unchecked when Inverse)
            // writes it back; the other controls leave the value as it is.
            if (!(value is bool) || (bool)value == Inverse) return Binding.DoNothing;
            // A parameter that is not an ExcelOutput yields null here.
            return parameter as ExcelOutput?;
        }
    }
}
