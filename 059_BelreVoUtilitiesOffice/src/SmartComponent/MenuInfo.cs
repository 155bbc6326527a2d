using System.Security;
using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.SmartComponent
{
    public class MenuInfo
    {
        public string Title { get; }
        public string TagName { get; }
        public string Type { get; }

        public MenuInfo(string title, string tagName, string type)
        {
            // Example: "R&D" becomes "R&amp;D"; this doubles up if the title already contains
            // escaped ampersands. Also, a null title throws here.
            Title = title.Replace("&", "&amp;"); // menu items render ampersand to denote hot keys
            TagName = tagName;
            Type = type;
        }

        public static MenuInfo FromJson(string json)
        {
            // Json.NET builds the object through this constructor, so a deserialized title is
            // escaped a second time.
            return JsonConvert.DeserializeObject<MenuInfo>(json);
        }

        public string EncodeToEscapedJson()
        {
            // Result is XML-escaped JSON, fit for an XML attribute such as ribbon markup.
            return SecurityElement.Escape(JsonConvert.SerializeObject(this));
        }
    }
}
