/*
 * Caches the tag name of each MSHTML element, keyed by object, through PropertyCache, and shares
 * one lazily created instance.
 */
using EvtaTra.Utilities;
using mshtml;

namespace SDMUtilities.Utilities
{
    public class HtmlTagNamePropertyCache : PropertyCache<object, string>
    {
        /// <summary>
        /// Created on the first use of Instance or by Initialize, and never reset in this class.
        /// </summary>
        private static HtmlTagNamePropertyCache _instance;

        public static HtmlTagNamePropertyCache Instance
        {
            get
            {
                if (_instance != null) return _instance;
                Initialize();
                return _instance;
            }
        }

        /// <summary>
        /// True once Instance or Initialize has run.
        /// </summary>
        public static bool IsInitialized => _instance != null;

        public static void Initialize()
        {
            // ReSharper disable once NonAtomicCompoundOperator
            _instance = _instance ?? new HtmlTagNamePropertyCache();
        }

        protected override string PropertyName => "tagName";

        protected override string GetPropertyValueImpl(object obj)
        {
            var cast = obj as IHTMLElement;
            // An object that is not an element gets an empty tag name without throwing, so the
            // base class stores that empty string for this key.
            if (cast == null)
            {
                Logger.LogDebug("Failed to cast object to IHTMLElement when trying to call proeprty on it."); // We don't want to invoke LogError since we're in a critical loop when this score gets called repeatedly
                return "";
            }
            return cast.tagName;
        }
    }
}
