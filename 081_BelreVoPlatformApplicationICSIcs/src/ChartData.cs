/*
 * Exposes one chart data entry as plain strings and string sequences over an FdsDataElement.
 * Scalar properties pass straight through to the element or to its nested Data and Fql children.
 * List properties convert between element lists and strings with ToStrings and ToXStrings on every
 * get and set. Formula is a text-only view built on top of RawFormula, which holds the formula as
 * an XML element.
 */
using System;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;
using System.Collections.Generic;
using System.Xml;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
    public class ChartData : IcsObject<FdsDataElement>
    {
        internal ChartData(FdsDataElement XmlElement)
            : base(XmlElement) { }
        public ChartData()
            : this(new FdsDataElement())
        { }
        public string Id
        {
            get
            {
                return this.XmlElement.Id;
            }
            set
            {
                this.XmlElement.Id = value;
            }
        }      
        /// <summary>
        /// Name is backed by the nested Data element's Id, which is separate from the entry's own
        /// Id above.
        /// </summary>
        public String Name
        {
            get
            {
                return this.XmlElement.Data.Id;
            }
            set
            {
                this.XmlElement.Data.Id = value;
            }
        }
        public string Ticker
        {
            get
            {
                return this.XmlElement.Ticker;
            }
            set
            {
                this.XmlElement.Ticker = value;
            }
        }
        /// <summary>
        /// Each get returns a fresh conversion of the element list, so changing the returned
        /// sequence leaves the element unchanged; only assigning a new sequence replaces the list.
        /// </summary>
        public IEnumerable<string> AppAttributes
        {
            get
            {
                return this.XmlElement.AppAttributes.ToStrings();
            }
            set
            {
                this.XmlElement.AppAttributes = value.ToXStrings();
            }
        }
        public IEnumerable<string> Attributes
        {
            get
            {
                return this.XmlElement.Attributes.ToStrings();
            }
            set
            {
                this.XmlElement.Attributes = value.ToXStrings();
            }
        }
        public IEnumerable<string> ChildIds
        {
            get
            {
                return this.XmlElement.ChildIds.ToStrings();
            }
            set
            {
                this.XmlElement.ChildIds = value.ToXStrings();
            }
        }
        public string DataType
        {
            get
            {
                return this.XmlElement.DataType;
            }
            set
            {
                this.XmlElement.DataType = value;
            }
        }
        public string Symbol
        {
            get
            {
                return this.XmlElement.Data.Fql.Symbol.Var.Value;
            }
            // The setter writes the same string to both Id and Value of the symbol variable, while
            // the getter reads only Value.
            set
            {
                this.XmlElement.Data.Fql.Symbol.Var.Id = value;
                this.XmlElement.Data.Fql.Symbol.Var.Value = value;
            }
        }
        public string Formula
        {
            get
            {
                return this.RawFormula.InnerText;
            }
            // Builds a new document holding one "formula" element whose only child is a text node,
            // so the value is stored as text and any markup in it is not parsed as XML.
            set
            {
                XmlDocument doc = new XmlDocument();
                XmlElement ele = doc.CreateElement("formula");
                ele.AppendChild(doc.CreateTextNode(value));
                doc.AppendChild(ele);
                this.RawFormula = doc.DocumentElement;
            }
        }
        /// <summary>
        /// Formula's getter reads InnerText from this element, which joins the text of all its
        /// descendants, so structured content assigned here comes back from Formula as flat text.
        /// </summary>
        public XmlElement RawFormula 
        {
            get
            {
                return this.XmlElement.Data.Fql.Formula.Content;
            }
            set
            {
                this.XmlElement.Data.Fql.Formula.Content = value;
            }
        }
        /// <summary>
        /// Di converts between strings and the element list in the same way as the other list
        /// properties, but it is stored on the nested Data element.
        /// </summary>
        public IEnumerable<string> Di
        {
            get
            {
                return this.XmlElement.Data.Di.ToStrings();
            }
            set
            {
                this.XmlElement.Data.Di = value.ToXStrings();
            }
        }
    }
}
