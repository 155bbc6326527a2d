/*
 * Turns an XML document into a map from each leaf element's Id to a breadcrumb path. Parse loads
 * and closes the reader, resets the result dictionary, then walks down from the root. Elements
 * with children add their DisplayName to the path. Leaves that have both Caption and Id record the
 * path plus their caption.
 */
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Xml;

namespace ScriptBuilder
{
  public class InsertXmlParser
  {
    private Dictionary<string, string> _paths;

    public Dictionary<string, string> Parse(XmlReader xmlReader)
    {
      XmlDocument document = new XmlDocument();
      try
      {
        document.Load(xmlReader);
      }
      finally
      {
        // The reader is closed even when Load throws.
        xmlReader.Close();
      }

      _paths = new Dictionary<string, string>();
      XmlNode root = document.DocumentElement;
      string path = "";
      ProcessChildren(root, path);
      
      return _paths;
    }

    private void ProcessChildren(XmlNode node, string path)
    {
      if (node.HasChildNodes)
      {
        XmlNode displayNameAttribute = node.Attributes.GetNamedItem("DisplayName");
        if(displayNameAttribute != null)
        {
          // The path string is passed by value, so siblings never see each other's additions.
          // Example: DisplayName "A", then "B", then a leaf with Caption "C" gives "A > B > C".
          path = path + Unescape(displayNameAttribute.Value) + " > ";
        }

        for (XmlNode child = node.FirstChild; child != null; child = child.NextSibling)
        {
          ProcessChildren(child, path);
        }
      }
      else
      {
        // A leaf without attributes, such as a text or whitespace node, has null Attributes and
        // is skipped.
        if (node.Attributes == null)
        {
          return;
        }
        XmlNode captionAttribute = node.Attributes.GetNamedItem("Caption");
        XmlNode idAttribute = node.Attributes.GetNamedItem("Id");
        if (captionAttribute != null && idAttribute != null)
        {
          // A repeated Id overwrites the earlier entry. An element with children is never recorded
          // here, even if it has Caption and Id.
          _paths[Unescape(idAttribute.Value)] = path + Unescape(captionAttribute.Value);
        }
      }
    }

    private string Unescape(string input)
    {
      // Collapses doubled ampersands, e.g. "R&&D" becomes "R&D".
      return Regex.Replace(input, "&&", "&");
    }
  }
}
