using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.RightClickTransformations
{
    [Serializable]
    [JsonObject(MemberSerialization.OptIn)]
    public class RightClickTransformation
    {
        [JsonProperty("isEnabled")]
        private readonly bool _isEnabled;

        [JsonProperty("launchesDialog")]
        private readonly bool _launchesDialog;

        [JsonProperty("dialogType")]
        private readonly string _dialogType;

        [JsonProperty("dialogUrl")]
        private readonly string _dialogUrl;

        [JsonProperty("isBinary")]
        private readonly bool _isBinary;

        [JsonProperty("display")]
        private readonly string _display;

        [JsonProperty("id")]
        private readonly string _id;

        [JsonProperty("transformParams")]
        private readonly IDictionary<string, string> _transformParams;

        [JsonProperty("url")]
        private readonly string _url;

        [JsonProperty("menu")]
        private readonly IDictionary<string, RightClickTransformation> _menu;

        /// <summary>
        ///     Determines if the transformation is available
        /// </summary>
        public bool IsEnabled
        {
            get { return _isEnabled; }
        }

        /// <summary>
        ///     Determines if the transformation has submenus
        /// </summary>
        public bool HasMenu
        {
            // For an instance built through the public constructor _menu is never null, so this is
            // true even with no submenu entries; it is false only when the deserialized JSON has
            // no menu.
            get { return (_menu != null); }
        }

        /// <summary>
        ///     Determines if the transformation shows a url dialog on launch
        /// </summary>
        public bool LaunchesDialog
        {
            get { return _launchesDialog; }
        }

        /// <summary>
        ///     The string literal that defines the type of URLAtlas dialog
        /// </summary>
        public string DialogType
        {
            get { return _dialogType; }
        }

        /// <summary>
        ///     The path to the url in which the dialog targets
        /// </summary>
        public string DialogUrl
        {
            get { return _dialogUrl; }
        }

        /// <summary>
        ///     Determines if the transformation returns Atlas or svg responses
        /// </summary>
        public bool IsBinary
        {
            get { return _isBinary; }
        }

        /// <summary>
        ///     The string literal in the menu structure that shows up the RightClickModel
        /// </summary>
        public string Display
        {
            get { return _display; }
        }

        /// <summary>
        ///     Internal string literal to identify the transformation
        /// </summary>
        public string Id
        {
            get { return _id; }
        }

        /// <summary>
        ///     Collection of key value pairs defining the query parameters
        /// </summary>
        public IDictionary<string, string> TransformParams
        {
            get { return _transformParams; }
        }

        /// <summary>
        ///     The path to transformation in which to query
        /// </summary>
        public string Url
        {
            get { return _url; }
        }

        /// <summary>
        ///     Submenu information defining a right click model
        /// </summary>
        public IDictionary<string, RightClickTransformation> Menu
        {
            get { return _menu; }
        }

        /// <summary>
        /// Used by Json.NET only; fields missing from the JSON stay null here, unlike the public
        /// constructor, which fills in empty dictionaries.
        /// </summary>
        [JsonConstructor]
		private RightClickTransformation() {}

        /// <summary>
        /// Turns a JSON object keyed by name into a read-only dictionary of top-level
        /// transformations.
        /// </summary>
        public static ReadOnlyDictionary<string, RightClickTransformation> JsonToRightClickTransformationCollection(string json)
        {
            var itemList = new Dictionary<string, RightClickTransformation>();

            var transformationList = JsonConvert.DeserializeObject<IDictionary<string, RightClickTransformation>>(json);

            // The explicit ICollection Add throws on a duplicate key, just as the indexer-free Add
            // would.
            foreach(var item in transformationList)
                ((ICollection<KeyValuePair<string, RightClickTransformation>>)itemList).Add(item);

            // Wrapping the local copy keeps callers from adding or removing entries.
            return new ReadOnlyDictionary<string, RightClickTransformation>(itemList);
        }

        public RightClickTransformation(bool isEnabled = false, bool launchesDialog = false, string dialogType = "", string dialogUrl = "", bool isBinary = false, string display = "", string id = "", IDictionary<string, string> transformParams = null, string url = "", IDictionary<string, RightClickTransformation> menu = null)
        {
            _isEnabled = isEnabled;
            _launchesDialog = launchesDialog;
            _dialogType = dialogType;
            _dialogUrl = dialogUrl;
            _isBinary = isBinary;
            _display = display;
            _id = id;
            // Null parameters become empty dictionaries, so TransformParams is never null for
            // instances made here.
            _transformParams = transformParams ?? new Dictionary<string, string>();
            _url = url;
            _menu = menu ?? new Dictionary<string, RightClickTransformation>();
           
        }
    }
}
