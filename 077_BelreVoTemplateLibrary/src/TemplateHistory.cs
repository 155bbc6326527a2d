using System.Collections.Generic;

namespace BelreVo.TemplateLibrary
{
    /// <summary>
    /// A cache of keys that have already been loaded by the Template Manager
    /// </summary>
    internal class TemplateHistory : JsonCacheFile<Dictionary<string, TemplateMetadata>>
    {
        internal TemplateHistory(IInputOutput ioImpl, ISettings settings) : base(ioImpl, settings)
        {
            Load();
        }

        override protected string Filename => "history.json";

        internal Dictionary<string, TemplateMetadata> History
        {
            get { return Data; }
        }

        internal bool HasAlreadyDownloaded(string key, TemplateMetadata templateMetadata)
        {
            if (!Data.ContainsKey(key)) return false;
            // A template counts as already downloaded only when both the etag and the new-until
            // date match what was stored, so re-publishing with new content shows it as new again.
            if (Data[key].Etag != templateMetadata.Etag) return false;
            if (Data[key].NewUntil == templateMetadata.NewUntil) return true;

            return false;
        }

        internal void Opened(string key, TemplateMetadata templateMetadata)
        {
            // Marks the cache dirty without saving; the caller is expected to call Save later.
            Data[key] = templateMetadata;
            HasChanged = true;
            // We want to save this, but delay it so that if they open many documents all at once we don't spend a lot of time saving.
        }
    }
}
