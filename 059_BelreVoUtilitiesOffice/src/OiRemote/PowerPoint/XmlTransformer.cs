/*
 * Rewrites tag XML strings with LINQ to XML. It can wrap an element in a new parent, unwrap named
 * elements while keeping their child elements, or overwrite one attribute name throughout a tree.
 * Each method parses its input and returns the re-serialised string.
 */
using System;
using System.Linq;
using System.Xml.Linq;

namespace BelreVo.Utilities.Office.OiRemote.PowerPoint
{
    internal static class XmlTransformer
    {
        public static string InsertNewParentForElement(string xml, string newParentElement, string adoptedElement)
        {
            var doc = XDocument.Parse(xml);
            // Only a direct child of a Data root is checked; any other layout throws
            // InvalidOperationException.
            var firstChild = doc.Element("Data")?.Element(adoptedElement);

            if (firstChild != null)
            {
                // firstChild still has a parent, so the constructor adds a copy; the original is
                // then removed and the wrapper is appended last. Example: <Data><Main/><X/></Data>
                // becomes <Data><X/><SrcLMs><Main/></SrcLMs></Data>.
                var newParent = new XElement(newParentElement, firstChild);
                firstChild.Remove();
                doc.Element("Data").Add(newParent);
                return doc.ToString();
            }
            else
            {
                throw new InvalidOperationException($"Error: Element '{adoptedElement}' not found in the provided XML.");
            }
        }

        public static string RemoveElementsByNameAndPreserveChildren(string root, string elementName)
        {
            XElement xmlRoot;
            try
            {
                xmlRoot = XElement.Parse(root);
            }
            catch (Exception ex)
            {
                throw new InvalidOperationException("Error parsing XML: " + ex.Message);
            }

            // The list snapshot lets elements be moved during the loop, and nested matches are
            // handled in document order. Example: <A><S><S><B/></S></S></A> becomes <A><B/></A>.
            foreach (var element in xmlRoot.Descendants(elementName).ToList())
            {
                var parent = element.Parent;
                if (parent != null)
                {
                    foreach (var child in element.Elements().ToList())
                    {
                        child.Remove();
                        // Moved children go to the end of the parent's children, not to where the
                        // removed element was; the removed element's text and attributes are
                        // dropped.
                        parent.Add(child);
                    }
                }

                element.Remove();
            }

            return xmlRoot.ToString();
        }

        public static string DeepUpdateAttributeInXml(string xmlTag, string newValue, string attributeName)
        {
            var doc = XElement.Parse(xmlTag);
            DeepUpdateAttributeInElement(doc, newValue, attributeName);
            return doc.ToString();
        }

        private static void DeepUpdateAttributeInElement(XElement element, string newValue, string attributeName)
        {
            var attribute = element.Attribute(attributeName);
            // Example: Text="a" is replaced with newValue, while Text="" or a missing Text is left
            // as it is, at every depth.
            if (!string.IsNullOrEmpty(attribute?.Value))
            {
                attribute.Value = newValue;
            }

            foreach (var child in element.Elements())
            {
                DeepUpdateAttributeInElement(child, newValue, attributeName);
            }
        }
    }
}
