/*
 * Loads a menu XML file from the assembly's embedded resources and expands its XInclude elements
 * with other embedded files. It then unwraps AOMExternalSection elements so their children sit
 * directly in the parent. The result is one merged document built in memory.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml;
using System.Xml.Linq;
using System.Collections.Generic;
using BelreVo.Utilities.Atlas;


namespace BelreVo.Office.MenuResource
{
    public class XIncludeNameHandler
    {
        public static XDocument HandleXInclude(string fileName)
        {
            XDocument doc = repalceXincludeWith(fileName);
            PruneRedundantNodes(doc);
            return doc;
        }

        private static XDocument repalceXincludeWith(string fileName)
        {
            var assembly = Assembly.GetExecutingAssembly();
            // Both the top-level file name and every href are resolved as embedded resource names
            // under this prefix, not as file paths.
            string resourceName = "BelreVo.Office.MenuResource.aom." + fileName;

            using (Stream stream = assembly.GetManifestResourceStream(resourceName))
            using (XmlReader reader = XmlReader.Create(stream))
            {
                XDocument doc = XDocument.Load(reader);
                // ToList takes a snapshot of the include elements so that replacing them does not
                // disturb the enumeration. Each include is replaced by the root of the fully
                // expanded target, because the recursive call expands that file's own includes
                // first. An include without href is logged and left in place.
                foreach (var node in doc.Descendants("{http://www.w3.org/2001/XInclude}include").ToList())
                {
                    XAttribute hrefAttr = node.Attribute("href");
                    if (hrefAttr == null)
                    {
                        Log.Error("Failed to find associated href attribute in xinclude node");
                    }
                    else
                    {
                        string href = hrefAttr.Value;
                        node.ReplaceWith(repalceXincludeWith(href).Root);
                    }
                }
                return doc;
            }
        }

        private static void PruneRedundantNodes(XDocument doc)
        {
            List<XElement> list = new List<XElement>();
            CollectNodes(doc.Root, list);

            foreach(var node in list)
            {
                PruneNode(node);
            }
        }

        /// <summary>
        /// Children are collected before their parent, so a nested section is unwrapped into its
        /// enclosing section before that one is unwrapped in turn. The name has no namespace, so
        /// only unqualified AOMExternalSection elements match.
        /// </summary>
        private static void CollectNodes(XElement ele, List<XElement> list)
        {
            foreach(var e in ele.Elements())
            {
                CollectNodes(e, list);
            }
            if (ele.Name == "AOMExternalSection")
            {
                list.Add(ele);
            }
        }

        private static void PruneNode(XElement ele)
        {
            // Only child elements replace the section; its text and comments are not carried over.
            ele.ReplaceWith(ele.Elements());
        }
    }
}
