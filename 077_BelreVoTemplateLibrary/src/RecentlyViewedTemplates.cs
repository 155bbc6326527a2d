/*
 * Keeps the recently viewed template keys in recently_viewed_templates.json and replaces them with
 * the server's list, saving at once, whenever that list differs.
 */
using System.Collections.Generic;

namespace BelreVo.TemplateLibrary
{
    /// <summary>
    /// A cache of the keys of the recently viewed templates
    /// </summary>
    internal class RecentlyViewedTemplates : JsonCacheFile<List<string>>
    {
        private readonly IInputOutput _ioImpl;

        internal RecentlyViewedTemplates(IInputOutput ioImpl, ISettings settings) : base(ioImpl, settings)
        {
            _ioImpl = ioImpl;
            Load();
        }

        override protected string Filename => "recently_viewed_templates.json";

        internal List<string> Keys
        {
            get { return Data; }
        }

        internal void UpdateRecentlyViewed(string templateKey)
        {
            // The server is updated first and its list is then fetched again, so the cache mirrors
            // the server's order.
            _ioImpl.UpdateRecentlyViewed(templateKey);
            UpdateFromServer(_ioImpl.GetRecentlyViewed());
        }

        internal void UpdateFromServer(List<string> templateKeys)
        {
            // A null list means the fetch failed, so the cached keys stay as they are.
            if (templateKeys == null || ListEquals(Data, templateKeys)) return;

            Data = templateKeys;
            HasChanged = true;
            Save();
        }

        /// <summary>
        /// Order-sensitive: the same keys in another order count as a change.
        /// </summary>
        private static bool ListEquals(List<string> a, List<string> b)
        {
            if (a.Count != b.Count) return false;
            for (var i = 0; i < a.Count; i++)
            {
                if (a[i] != b[i]) return false;
            }

            return true;
        }
    }
}
