using System;
using System.Collections.Generic;
using Newtonsoft.Json.Linq;

namespace BelreVo.TemplateLibrary
{
    /// <summary>
    /// Contains the menu structure and decodes the JSON input
    /// </summary>
    internal class MenuElement
    {
        public ElementType Type { get; private set; }
        public string Category { get; set; }

        public string Tag { get; private set; }
        public string Label { get; private set; }
        public string Supertip { get; private set; }
        public string Image { get; private set; }
        public string ActionId { get; private set; }

        public bool HasNewIcon { get; private set; }

        public bool IsDisabled { get; private set; }

        public TemplateMetadata TemplateMetadata { get; private set; }

        public string TemplateKey { get; private set; }

        public enum ElementType
        {
            Separator,
            Template,
            Url,
            ActionId
        }

        readonly DateTime _modtime;
        readonly string _description;

        /// <summary>
        /// Get Tag, Action Id and ElementType from a Json element
        /// </summary>
        private static (string actionId, ElementType type) GetActionIdAndType(JObject item)
        {
            // Precedence is path, then url, then action_id; an item with several of them is
            // treated as the first found.
            if (!string.IsNullOrEmpty(item.Value<string>(Constants.JsonPathAttribute)))
            {
                return ("TemplateLibrary.Template", ElementType.Template);
            }
            
            if (!string.IsNullOrEmpty(item.Value<string>(Constants.JsonUrlAttribute)))
            {
                return ("TemplateLibrary.OpenUrl", ElementType.Url);
            }
            
            var actionId = item.Value<string>("action_id");
            if (!string.IsNullOrEmpty(actionId))
            {
                return (actionId, ElementType.ActionId);
            }

            return (null, ElementType.Separator);
        }

        /// <summary>
        /// Determine whether the Json item is a menu separator or not
        /// </summary>
        private static bool IsSeparator(JObject item)
        {
            // If we are sent an empty menu item, with no category, it's a separator
            // If we are sent menu item with a category, but no template path and no title, it's a subfolder
            return !item.HasValues ||
                   (item.Count == 1 && item["category"] != null);
        }
        
        static class Constants
        {
            public const string JsonPathAttribute = "path";
            public const string JsonUrlAttribute = "url";
            public const string JsonCategoryAttribute = "category";
        }

        /// <summary>
        /// Convert a string
        /// </summary>
        internal static List<MenuElement> JsonToMenu(string input)
        {
            var json = JArray.Parse(input);

            var result = new List<MenuElement>();
            foreach (var item in json)
            {
                // Every array entry must be a JSON object; any other token makes the cast throw.
                result.Add(new MenuElement((JObject) item));
            }

            return result;
        }

        internal MenuElement(JObject item)
        {
            Category = item.Value<string>("category");
            // Categories are paths that must end in "/", such as "Reports/Monthly/"; others are
            // only logged and still used.
            if (!string.IsNullOrEmpty(Category) && !Category.EndsWith("/"))
            {
                TLLog.Error($"Ill-formed category in menu item: {item}");
            }

            if (IsSeparator(item))
            {
                Type = ElementType.Separator;
                return;
            }

            Label = item.Value<string>("title");
            TemplateKey = item.Value<string>(Constants.JsonPathAttribute);
            Tag = TemplateKey ?? item.Value<string>(Constants.JsonUrlAttribute);
            // A missing modtime yields default(DateTime) instead of failing.
            _modtime = item.Value<DateTime>("modtime");
            _description = item.Value<string>("description");
            
            Supertip = _description?.Replace("{modtime}", Utilities.ClientFacingDateTime(_modtime))
                                    .Replace("{moddate}", Utilities.ClientFacingDate(_modtime));

            (ActionId, Type) = GetActionIdAndType(item);
            // A non-separator item without path, url or action_id ends as a separator after its
            // fields are read.
            if (Type == ElementType.Separator)
            {
                TLLog.Error($"Ill-formed menu item, could not find an action id for: {item}");
            }

            HasNewIcon = item.Value<bool?>("newicon") ?? false;
            IsDisabled = item.Value<bool?>("disabled") ?? false;

            var etag = item.Value<string>("etag");
            var refreshOnOpen = item.Value<bool?>("refresh_on_open") ?? false;
            var newUntil = item.Value<DateTime?>("new_until") ?? DateTime.MinValue;
            // Metadata exists only for items with an etag; it is what the download history
            // compares against.
            if (!string.IsNullOrEmpty(etag))
            {
                TemplateMetadata = new TemplateMetadata(etag, refreshOnOpen, newUntil);
            }

            Image = item.Value<string>("image");
        }

        /// <summary>
        /// Return a copy of this menuelement that can be manipulated without worrying about affecting the original
        /// </summary>
        internal MenuElement Copy()
        {
            // The copy is shallow; TemplateMetadata is shared with the original.
            return (MenuElement)MemberwiseClone();
        }

    }
}
