/*
 * Parses the XAML into an XElement tree and walks it recursively. WriteElement maps each element
 * name to an HTML tag, and WriteAttributes turns the attributes it knows into HTML attributes plus
 * one inline style. WriteContent recurses into child elements and encodes text. Elements without a
 * mapped tag write only their content, and property elements are skipped. Color, Number and
 * Thickness turn WPF value syntax into CSS.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Text;
using System.Xml.Linq;

namespace RMSContribution
{
	/// <summary>
	/// Writes a FlowDocument, as XAML, as HTML: paragraphs, sections, lists, tables, runs and spans
	/// with their fonts, colours, decorations, alignment, margins and borders as inline styles,
	/// hyperlinks, line breaks and images. Elements it does not know give their content only.
	/// </summary>
	public static class HtmlFromXamlConverter
	{
		/// <summary>
		/// Maps the XAML element's local name to its HTML tag; List is not here because its tag
		/// depends on MarkerStyle.
		/// </summary>
		private static readonly Dictionary<string, string> Tags = new Dictionary<string, string>
		{
			{ "FlowDocument", "div" }, { "Section", "div" }, { "Paragraph", "p" }, { "ListItem", "li" },
			{ "Table", "table" }, { "TableRowGroup", "tbody" }, { "TableRow", "tr" }, { "TableCell", "td" },
			{ "Run", "span" }, { "Span", "span" }, { "Bold", "b" }, { "Italic", "i" }, { "Underline", "u" },
			{ "Hyperlink", "a" }, { "LineBreak", "br" }, { "Image", "img" },
		};

		/// <summary>
		/// MarkerStyle values that give a numbered list; any other value, or no MarkerStyle at all,
		/// gives ul.
		/// </summary>
		private static readonly string[] OrderedMarkers = { "Decimal", "LowerLatin", "UpperLatin", "LowerRoman", "UpperRoman" };

		public static string ConvertXamlToHtml(string xamlString, bool asFullDocument)
		{
			// PreserveWhitespace keeps whitespace-only text between elements, such as the space
			// between two Runs, so WriteContent copies it into the HTML.
			XElement document = XElement.Parse(xamlString, LoadOptions.PreserveWhitespace);
			StringBuilder html = new StringBuilder();
			// With asFullDocument false the result is a fragment that starts with the root's tag,
			// for example div for a FlowDocument.
			if (asFullDocument)
			{
				html.Append("<html><body>");
			}
			WriteElement(document, html);
			if (asFullDocument)
			{
				html.Append("</body></html>");
			}
			return html.ToString();
		}

		private static void WriteElement(XElement element, StringBuilder html)
		{
			string name = element.Name.LocalName;
			string tag;
			if (name == "List")
			{
				tag = OrderedMarkers.Contains((string)element.Attribute("MarkerStyle")) ? "ol" : "ul";
			}
			else if (!Tags.TryGetValue(name, out tag))
			{
				// An unmapped element writes no tag of its own, but its children are still
				// converted.
				WriteContent(element, html);
				return;
			}

			html.Append('<').Append(tag);
			WriteAttributes(element, html);
			// br and img are self-closed and return before the Text attribute and the children, so
			// anything inside them is not written.
			if (tag == "br" || tag == "img")
			{
				html.Append(" />");
				return;
			}
			html.Append('>');
			// Text held in a Text attribute is written first, then any child nodes.
			string text = (string)element.Attribute("Text");
			if (text != null)
			{
				html.Append(WebUtility.HtmlEncode(text));
			}
			WriteContent(element, html);
			html.Append("</").Append(tag).Append('>');
		}

		private static void WriteContent(XElement element, StringBuilder html)
		{
			foreach (XNode node in element.Nodes())
			{
				if (node is XElement)
				{
					XElement child = (XElement)node;
					// Property elements such as <Table.Columns> describe the parent, not content.
					if (!child.Name.LocalName.Contains("."))
					{
						WriteElement(child, html);
					}
				}
				else if (node is XText)
				{
					// Text is HTML-encoded, so a "<" in the document becomes &lt; rather than
					// markup.
					html.Append(WebUtility.HtmlEncode(((XText)node).Value));
				}
			}
		}

		private static void WriteAttributes(XElement element, StringBuilder html)
		{
			// CSS declarations are gathered into one style attribute, while span, link and image
			// attributes are appended to the tag at once.
			List<string> style = new List<string>();
			foreach (XAttribute attribute in element.Attributes())
			{
				string value = attribute.Value;
				switch (attribute.Name.LocalName)
				{
					case "FontFamily": style.Add("font-family:" + value); break;
					case "FontSize": style.Add("font-size:" + Number(value) + "px"); break;
					case "FontWeight": style.Add("font-weight:" + value.ToLowerInvariant()); break;
					case "FontStyle": style.Add("font-style:" + value.ToLowerInvariant()); break;
					case "Foreground": style.Add("color:" + Color(value)); break;
					case "Background": style.Add("background-color:" + Color(value)); break;
					case "TextAlignment": style.Add("text-align:" + value.ToLowerInvariant()); break;
					case "TextDecorations":
						// Only Strikethrough is told apart; every other decoration value gives
						// underline.
						style.Add("text-decoration:" + (value.IndexOf("Strikethrough", StringComparison.OrdinalIgnoreCase) >= 0 ? "line-through" : "underline"));
						break;
					case "Margin": style.Add("margin:" + Thickness(value)); break;
					case "Padding": style.Add("padding:" + Thickness(value)); break;
					case "BorderThickness": style.Add("border-style:solid;border-width:" + Thickness(value)); break;
					case "BorderBrush": style.Add("border-color:" + Color(value)); break;
					case "ColumnSpan": html.Append(" colspan=\"").Append(value).Append('"'); break;
					case "RowSpan": html.Append(" rowspan=\"").Append(value).Append('"'); break;
					case "NavigateUri": html.Append(" href=\"").Append(WebUtility.HtmlEncode(value)).Append('"'); break;
					case "Source": html.Append(" src=\"").Append(WebUtility.HtmlEncode(value)).Append('"'); break;
				}
			}
			if (style.Count > 0)
			{
				// Declarations are joined with ";" and the whole string is HTML-encoded, so quotes
				// in a value such as a font family are escaped inside the attribute.
				html.Append(" style=\"").Append(WebUtility.HtmlEncode(string.Join(";", style))).Append('"');
			}
		}

		/// <summary>
		/// WPF writes colours as #AARRGGBB; HTML takes #RRGGBB.
		/// </summary>
		private static string Color(string value)
		{
			// For example, #FF336699 has length 9 and becomes #336699, dropping the alpha; named
			// colours and #RRGGBB pass unchanged.
			return value.StartsWith("#") && value.Length == 9 ? "#" + value.Substring(3) : value;
		}

		private static string Number(string value)
		{
			double number;
			// Parses in the invariant culture and keeps at most two decimals, so 12.3456 gives
			// 12.35 and 14 gives 14; text that does not parse is passed through as it is.
			return double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out number)
				? number.ToString("0.##", CultureInfo.InvariantCulture) : value;
		}

		/// <summary>
		/// WPF's thickness is "all", "left,top" or "left,top,right,bottom"; CSS takes top right bottom
		/// left.
		/// </summary>
		private static string Thickness(string value)
		{
			// Each part becomes a px value, so "1,2,3,4" gives 1px 2px 3px 4px before reordering.
			string[] parts = value.Split(',').Select(p => Number(p.Trim()) + "px").ToArray();
			if (parts.Length == 4)
			{
				// WPF left,top,right,bottom of 1,2,3,4 becomes CSS 2px 3px 4px 1px.
				return string.Join(" ", parts[1], parts[2], parts[3], parts[0]);
			}
			if (parts.Length == 2)
			{
				// WPF gives horizontal then vertical; CSS wants vertical first, so "5,10" gives
				// 10px 5px.
				return string.Join(" ", parts[1], parts[0]);
			}
			// A single value such as 8 gives 8px, which CSS applies to every side.
			return parts[0];
		}
	}
}
