/*
 * Turns an XML menu description into a tree of AdditionalDisplaysTree items, keeping only
 * Component or Custom entries for which HasComponentAccess holds and at least one output action is
 * supported. Parse loads the whole document, closes the reader, resets the result list and walks
 * from the document element. ProcessChildren recurses depth first and builds each menu's children
 * before deciding whether to keep that menu, so menus left empty are dropped at every level. Items
 * directly under the document element go into the returned list; deeper items go into their
 * parent's Children. Each Parse call starts a new list.
 */
using BelreVo.Interop.BelreVoApp;
using System.Collections.Generic;
using System.Xml;
using System.Text.RegularExpressions;

namespace ScriptBuilder
{
    public class AdditionalDisplaysParser
    {
        private List<AdditionalDisplaysTree> _additionalDisplays;
        private IsActionSupportedDelegate _isActionSupported;
        private BelreVoAppInternal _fai = new BelreVoAppInternalClass();
        public AdditionalDisplaysParser(IsActionSupportedDelegate isActionSupported)
        {
            _isActionSupported = isActionSupported;
        }

        public List<AdditionalDisplaysTree> Parse(XmlReader xmlReader)
        {
            XmlDocument xmlDocument = new XmlDocument();
            try
            {
                xmlDocument.Load(xmlReader);
            }
            finally
            {
                // Runs even when Load throws, so the reader is closed on malformed XML as well.
                xmlReader.Close();
            }

            _additionalDisplays = new List<AdditionalDisplaysTree>();
            XmlNode startingNode = xmlDocument.DocumentElement;
            ProcessChildren(startingNode, null);
            return _additionalDisplays;
        }

        private void ProcessChildren(XmlNode node, AdditionalDisplaysTree current)
        {
            AdditionalDisplaysTree newItem = new AdditionalDisplaysTree();
            // Text, comment and similar nodes have no attribute collection and are skipped here.
            if (node.Attributes == null)
                return;
            XmlNode type = node.Attributes.GetNamedItem("Type");
            string sType = type != null ? type.Value : "";

            if (node.HasChildNodes && (sType == "Menu" || sType.Length == 0))
            {
                string sLabel = "";
                XmlNode displayName = node.Attributes.GetNamedItem("DisplayName");
                if (displayName != null)
                {
                    // & has no special meaning in the pattern, so this is a plain text
                    // replacement: "Save && Print" becomes "Save & Print".
                    sLabel = Regex.Replace(displayName.Value, "&&", "&");
                }
                newItem.Label = sLabel;
                newItem.Children = new List<AdditionalDisplaysTree>();
                newItem.IsExpanded = true;

                for (XmlNode c = node.FirstChild; c != null; c = c.NextSibling)
                {
                    ProcessChildren(c, newItem);
                }
            }
            // Component or Custom item.
            else if (sType == "Component" || sType == "Custom")
            {
                XmlNode caption = node.Attributes.GetNamedItem("Caption");
                XmlNode id = node.Attributes.GetNamedItem("Id");
                newItem.Label = caption != null ? Regex.Replace(caption.Value, "&&", "&") : "";
                newItem.Id = id != null ? Regex.Replace(id.Value, "&&", "&") : "";
                newItem.Children = null;

                // Filtered components return before the attach step, so they never reach the tree.
                if (!_fai.HasComponentAccess(newItem.Id) || !CanScriptComponentAtAll(newItem.Id))
                    return;
            }
            else
            {
                return;
            }

            // The document element's parent is the XmlDocument, whose parent is null, so the root
            // element itself is never attached; only its descendants are.
            if (node.ParentNode.ParentNode == null)
                return;

            // Children were processed before this check, so a menu whose descendants were all
            // filtered out arrives with an empty list and is dropped, which can in turn leave its
            // own parent empty.
            if (node.HasChildNodes && (sType == "Menu" || sType.Length == 0) && newItem.Children.Count == 0)
                return;

            if (node.ParentNode.ParentNode.ParentNode == null) // Root level item.
                _additionalDisplays.Add(newItem);
            else
                current.Children.Add(newItem);
        }

        private bool CanScriptComponentAtAll(string id)
        {
            // Short-circuits, so later actions are not queried once one returns true.
            return _isActionSupported.Invoke(id, "PRINT") 
                || _isActionSupported.Invoke(id, "PDF") 
                || _isActionSupported.Invoke(id, "SPREADSHEET") 
                || _isActionSupported.Invoke(id, "DOCUMENT");
        }
    }
}
