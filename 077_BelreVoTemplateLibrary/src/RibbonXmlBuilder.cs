/*
 * Builds ribbon dynamicMenu XML from parsed menu elements. Each element becomes a button or a
 * separator inside nested menu elements created from its /-separated category path, and each
 * path's menu is cached so items in the same category share it. A new-icon marker is then
 * propagated from buttons up to every enclosing menu. The root's children are written as an
 * indented fragment without the dynamicMenu wrapper or an XML declaration.
 */
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;
using System.Xml.Linq;
using Newtonsoft.Json.Linq;

namespace BelreVo.TemplateLibrary
{
    /// <summary>
    /// Converts the Json menu structure to XML
    /// </summary>
    internal class RibbonXmlBuilder
    {
        private readonly XDocument _document = new XDocument(new XElement("dynamicMenu"));
        /// <summary>
        /// Maps a full category path such as A/B/ to its menu element, so each path yields exactly
        /// one menu however many items share it.
        /// </summary>
        private readonly Dictionary<string,XElement> _menusFromPath = new Dictionary<string, XElement>();
        private readonly TemplateHistory _templateHistory;
        private readonly TemplateList _templateList;

        private static class Constants
        {
            public const string ImageMsoXmlAttribute = "imageMso";
            public const string ImageXmlAttribute = "image";
            public const string LabelXmlAttribute = "label";
            public const string NewIconOfficeImage = "WhatsNewRecentUpdates";
            public const string Enabled = "enabled";
        }

        public static string MenuToXml(TemplateList templates, TemplateHistory templateHistory, List<MenuElement> menus)
        {
            var x = new RibbonXmlBuilder(templates, templateHistory);
            return x.BuildXmlFromMenu(menus);
        }

        public RibbonXmlBuilder(TemplateList templates, TemplateHistory templateHistory)
        {
            _templateHistory = templateHistory;
            _templateList = templates;
        }

        private string BuildXmlFromMenu(List<MenuElement> menuElements)
        {
            foreach (var menu in menuElements)
            {
                if (menu.Type == MenuElement.ElementType.Separator)
                {
                    AddSeparator(menu.Category);
                    continue;
                }

                var menuSource = GetMenu(menu.Category);
                var xmlAttributes = GetXmlAttributes(menu);
                // Items with an invalid category, for which GetMenu returns null, are dropped.
                if (menuSource == null)
                {
                    continue;
                }

                menuSource.Add(new XElement("button", xmlAttributes.ToArray()));
            }

            // Runs only after all buttons exist, because a menu's icon depends on every
            // descendant.
            foreach (var elem in _document.Root.Elements())
            {
                PropagateNewIcon(elem);
            }

            var s = new StringBuilder();
            var settings = new XmlWriterSettings
            {
                OmitXmlDeclaration = true,
                Indent = true,
                ConformanceLevel = ConformanceLevel.Fragment
            };

            // Only the root's children are written, which gives several top-level elements and so
            // needs ConformanceLevel.Fragment.
            using (var xmlWriter = XmlWriter.Create(s, settings))
            {
                foreach (var elem in _document.Root.Elements())
                {
                    elem.WriteTo(xmlWriter);
                }
            }

            return s.ToString();
        }
        
        private List<object> GetXmlAttributes(MenuElement menu)
        {
            var attributes = new List<object>
            {
                new XAttribute(Constants.LabelXmlAttribute, menu.Label)
            };

            void AppendOptionalAttribute(string attributeName, string value)
            {
                if (!string.IsNullOrEmpty(value))
                {
                    attributes.Add(new XAttribute(attributeName, value));
                }
            }

            AppendOptionalAttribute("tag", menu.Tag);
            AppendOptionalAttribute("supertip", menu.Supertip);

            if (!string.IsNullOrEmpty(menu.ActionId))
            {
                attributes.Add(new XElement("Actions",
                    new XElement("Action", new XAttribute("ActionID", menu.ActionId))));
            }

            // A flagged item shows the new icon unless it is a template that the history records
            // as downloaded with the current etag and new-until date; a flagged item without a
            // TemplateKey always shows it. The new icon takes precedence over any image the item
            // sets.
            if (menu.HasNewIcon && (menu.TemplateKey == null ||
                                    !_templateHistory.HasAlreadyDownloaded(menu.TemplateKey,
                                        _templateList.Templates[menu.TemplateKey])))
            {
                attributes.Add(new XAttribute(Constants.ImageMsoXmlAttribute, Constants.NewIconOfficeImage));
            }
            else if (!string.IsNullOrEmpty(menu.Image))
            {
                // An mso: prefix selects a built-in Office image, e.g. mso:FileOpen gives
                // imageMso="FileOpen"; any other value is used as a custom image name.
                if (menu.Image.StartsWith("mso:"))
                {
                    attributes.Add(new XAttribute(Constants.ImageMsoXmlAttribute, menu.Image.Substring(4)));
                }
                else
                {
                    attributes.Add(new XAttribute(Constants.ImageXmlAttribute, menu.Image));
                }
            }

            if (menu.IsDisabled)
            {
                attributes.Add(new XAttribute(Constants.Enabled, "false"));
            }

            return attributes;

        }

        /// <summary>
        /// Resolves parent menus recursively from the text before the last inner slash. Tracing
        /// A/B/: lastChar is 2 and the slash before it is at 1, so the parent is GetMenu("A/") and
        /// the label is B. Tracing A/: there is no earlier slash, so the parent is the root and the
        /// label is A.
        /// </summary>
        private XElement GetMenu(string categoryPath)
        {
            if (string.IsNullOrEmpty(categoryPath) || categoryPath == "/")
            {
                return _document.Root;
            }

            // Any single character other than / cannot be a /-terminated path and is rejected.
            if (categoryPath.Length < 2)
            {
                TLLog.Error($"'{categoryPath}' is an invalid category value, it should be empty or /-terminated");
                return null;
            }

            if (_menusFromPath.TryGetValue(categoryPath, out var ret))
            {
                return ret;
            }
            
            ret = _document.Root;
            var lastChar = categoryPath.Length - 2;
            var i = categoryPath.LastIndexOf('/', lastChar);
            var start = i + 1;
            if (i >= 0)
            {
                ret = GetMenu(categoryPath.Substring(0, i + 1));
            }

            var label = categoryPath.Substring(start, lastChar - start + 1);

            var newMenu = new XElement("menu",
                new XAttribute(Constants.LabelXmlAttribute, label));

            // If the parent could not be resolved, the new menu stays unattached but is still
            // cached under its path.
            ret?.Add(newMenu);
            _menusFromPath.Add(categoryPath, newMenu);
            return newMenu;
        }

        private void AddSeparator(string category)
        {
            var e = new XElement("menuSeparator");
            // An empty category puts the separator on the root; an invalid category drops it.
            if (string.IsNullOrEmpty(category))
            {
                _document.Root.Add(e);
                return;
            }

            GetMenu(category)?.Add(e);
        }

        /// <summary>
        /// If a child element in the menu has a new icon tag, also add a new icon tag to the parent elements
        /// </summary>
        /// <remarks>So that the user can see that new documents are available, even if the menu is closed</remarks>
        private bool PropagateNewIcon(XElement element)
        {
            // Depth-first. An element that already carries the new icon returns true without
            // visiting its children. Otherwise every child is visited with no early exit, so all
            // nested menus receive the icon before their parent is marked.
            if (element.Attribute(Constants.ImageMsoXmlAttribute) ?.Value == Constants.NewIconOfficeImage)
            {
                return true;
            }

            var hasNewIcon = false;
            foreach (var child in element.Elements())
            {
                if (PropagateNewIcon(child))
                {
                    hasNewIcon = true;
                }
            }
            if (hasNewIcon)
            {
                element.Add(new XAttribute(Constants.ImageMsoXmlAttribute, Constants.NewIconOfficeImage));
            }

            return hasNewIcon;
        }
    }
}
