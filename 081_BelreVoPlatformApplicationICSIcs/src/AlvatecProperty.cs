/*
 * Exposes a chart property element whose text content holds a "name=value" pair and may also carry
 * a prefetch block with a symbol and a formula. Name and Value parse the content on every read and
 * rebuild the whole string on every write, so setting one keeps the other. A property is either
 * literal or prefetched. Giving Value a non-null value drops the prefetch block. Setting Symbol,
 * Formula or RawFormula creates the block if needed and cuts the content back to "Name=", so Value
 * then reads as null.
 */
using System.Collections.Generic;
using System.Text;
using System.Xml;

using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
    public class AlvatecProperty : IcsObject<FdsPropertyElement>
    {
        public string Name
        {
            get
            {
                return this.ParseContent().Key;
            }
            set
            {
                // The current Value is read first so it survives the rename, and a null Value
                // becomes an empty right-hand side. For example, renaming to "Color" with no value
                // gives "Color=".
                this.XmlElement.Content = new StringBuilder(value).Append("=").Append(this.Value ?? string.Empty).ToString();
            }
        }

        public string Value
        {
            get
            {
                return this.ParseContent().Value;
            }
            set
            {
                // Only a non-null value makes the property literal. Assigning null keeps any
                // prefetch block and writes "Name=", which Value reads back as null.
                if (value != null)
                {
                    this.TogglePrefetch(false);
                }
                this.XmlElement.Content = new StringBuilder(this.Name).Append("=").Append(value ?? string.Empty).ToString();
            }
        }

        private KeyValuePair<string, string> ParseContent()
        {
            string content = this.XmlElement.Content;
            // Missing content yields a null name and a null value.
            if (content == null) { return new KeyValuePair<string, string>(null, null); }
            content = content.Trim();

            // A trailing '=' means there is no value. For example, " Color = " trims to "Color =",
            // loses the '=' and trims again to "Color", which is returned with a null value.
            if (content.EndsWith("="))
            {
                content = content.Substring(0, content.Length - 1).Trim();
                return new KeyValuePair<string, string>(content, null);
            }

            // The content is split at the first '=', so "a = b=c" gives the name "a" and the value
            // "b=c". The content must contain '=': otherwise IndexOf returns -1 and Substring
            // throws ArgumentOutOfRangeException.
            string name = content.Substring(0, content.IndexOf('=')).Trim();
            string value = content.Substring(content.IndexOf('=') + 1).Trim();

            return new KeyValuePair<string, string>(name, value);
        }

        private void TogglePrefetch(bool pre)
        {
            if (pre)
            {
                if (this.XmlElement.PreFetch == null)
                {
                    this.XmlElement.PreFetch = new PreFetchElement();
                }

                // Clearing the literal value marks the property as prefetched while keeping the
                // existing Name.
                this.XmlElement.Content = this.Name + "=";
            }
            if (!pre)
            {
                // Once the prefetch block is dropped, Symbol, Formula and RawFormula all read as
                // null.
                this.XmlElement.PreFetch = null;
            }
        }

        public string Symbol
        {
            get
            {
                if (this.XmlElement.PreFetch == null) { return null; }
                return this.XmlElement.PreFetch.Fql.Symbol.Var.Value;
            }
            set
            {
                this.TogglePrefetch(true);
                // The same string is written as both the variable's value and its id.
                this.XmlElement.PreFetch.Fql.Symbol.Var.Value = value;
                this.XmlElement.PreFetch.Fql.Symbol.Var.Id = value;
            }
        }

        public string Formula
        {
            get
            {
                if (this.XmlElement.PreFetch == null) { return null; }
                return this.RawFormula.InnerText;
            }
            set
            {
                this.TogglePrefetch(true);
                // The text is wrapped in a standalone <formula> element, so RawFormula receives
                // that element and Formula later reads the text back through InnerText.
                XmlDocument document = new XmlDocument();
                XmlElement formula = document.CreateElement("formula");
                formula.AppendChild(document.CreateTextNode(value));
                document.AppendChild(formula);

                this.RawFormula = document.DocumentElement;
            }
        }

        public XmlElement RawFormula
        {
            get
            {
                if (this.XmlElement.PreFetch == null) { return null; }
                return this.XmlElement.PreFetch.Fql.Formula.Content;
            }
            set
            {
                this.TogglePrefetch(true);
                this.XmlElement.PreFetch.Fql.Formula.Content = value;
            }
        }

        internal AlvatecProperty(FdsPropertyElement XmlElement)
            : base(XmlElement)
        {
        }

        public AlvatecProperty()
            : this(new FdsPropertyElement())
        {
        }

    }
}
