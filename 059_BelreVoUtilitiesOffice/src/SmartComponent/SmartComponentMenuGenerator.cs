/*
 * Builds a grouped menu model from a shape's tags. A tag value becomes a MenuInfo only if it
 * parses as an XML element named SMARTCOMPATTR that carries both DisplayName and ContentType
 * attributes. The entries are then grouped by ContentType into a dictionary whose lists are sorted
 * by title. Tags that do not qualify are skipped silently.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Xml.Linq;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.Utilities.Office.SmartComponent
{
    public class SmartComponentMenuGenerator : ISmartComponentMenuGenerator
    {
        public Dictionary<string, List<MenuInfo>> GetMenuForShape(Shape shape)
        {
            var infoList = new List<MenuInfo>();
            var dictionary = new Dictionary<string, List<MenuInfo>>();

            // PowerPoint's Tags collection is 1-based, so the index runs from 1 through Count
            // inclusive.
            for (var index = 1; index <= shape.Tags.Count; index++)
            {
                var tagName = shape.Tags.Name(index);
                string text;
                string type;
                if (TryGetTextAndType(shape.Tags.Value(index), out text, out type))
                    infoList.Add(new MenuInfo(text, tagName, type));
            }

            // Distinct yields each content type once, so Dictionary.Add in GenerateSubMenu never
            // sees a duplicate key.
            foreach (var group in infoList.Select(x => x.Type).Distinct())
            {
                GenerateSubMenu(dictionary, group, infoList);
            }

            return dictionary;
        }

        private static void GenerateSubMenu(Dictionary<string, List<MenuInfo>> menu, string group, List<MenuInfo> info)
        {
            var sublist = new List<MenuInfo>();

            foreach (var menuInfo in info.Where(x => x.Type == group))
                sublist.Add(menuInfo);

            // Titles are compared after MenuInfo has escaped their ampersands, using
            // culture-sensitive string ordering.
            sublist.Sort(delegate(MenuInfo a, MenuInfo b)
            { return string.Compare(a.Title, b.Title); });

            menu.Add(group, sublist);
        }

        private static bool TryGetTextAndType(string tag, out string text, out string type)
        {
            text = string.Empty;
            type = string.Empty;

            XElement element;

            if ((element = IsXmlAndHasElement(tag)) == null)
                return false;

            var displayName = element.Attribute("DisplayName")?.Value;
            var contentType = element.Attribute("ContentType")?.Value;

            // Both attributes are required; for example, an element with only DisplayName is
            // skipped and its out values stay empty.
            if (displayName == null || contentType == null)
                return false;

            text = displayName;
            type = contentType;
            return true;
        }

        private static XElement IsXmlAndHasElement(string xml)
        {
            XElement element = null;

            try
            {
                element = XElement.Parse(xml);
            }
            catch (XmlException)
            {
                return null;
            }

            // Well-formed XML whose root element has any other name is treated as not a menu tag.
            return element.Name != "SMARTCOMPATTR" ? null : element;
        }
    }
}
