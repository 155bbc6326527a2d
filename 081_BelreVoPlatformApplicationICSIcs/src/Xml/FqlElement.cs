using System.Diagnostics.Contracts;
using System.Xml;
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
    /// <summary>
    /// FQL API: Query object
    /// </summary>
	public class FqlElement
	{
		#region Private declarations

		private FqlSymbolElement symbol;
		private FormulaElement formula;

		#endregion

		#region Public properties

        /// <summary>
        /// FQL API: description of query cross products within symbol tags and field mappings within var tag
        /// </summary>
		[XmlElement("symbol")]
		public FqlSymbolElement Symbol
		{
			// symbol and formula are lower case in the XML, unlike the other elements; the names
			// must match exactly.
			get { return symbol ?? (symbol = new FqlSymbolElement()); }
			set { symbol = value; }
		}

        /// <summary>
        /// FQL API: description of FQL csv expansion within symbol tag, and optionally data field mappings within var tag
        /// </summary>
		[XmlElement("formula")]
		public FormulaElement Formula
		{
			get { return formula ?? (formula = new FormulaElement()); }
			set { formula = value; }
		}

		#endregion
	}

    /// <summary>
    /// Keeps the formula as raw XML so that any child markup survives a round trip without a
    /// matching class.
    /// </summary>
    public class FormulaElement : IXmlSerializable
    {
        #region constructors

        public FormulaElement()
        {
            // Starts from an empty formula element so that Content is never null, even when no XML
            // was read.
            var formulaXmlWithNameSpace = "<formula />";
            var document = new XmlDocument();
            document.LoadXml(formulaXmlWithNameSpace);
            Content = document.DocumentElement;
        }

        #endregion

        #region IXmlSerializable

        public System.Xml.Schema.XmlSchema GetSchema()
        {
            return null;
        }

        public XmlElement Content { get; set; }

        public void ReadXml(XmlReader reader)
        {
            Contract.Requires(reader != null);

            var doc = new XmlDocument();
            // With no resolver, external entities and DTD references in the formula are not
            // fetched while it is loaded.
            doc.XmlResolver = null;
            // ReadOuterXml moves the reader past the whole formula element, which the serializer
            // needs before it moves on to the next sibling.
            doc.LoadXml(reader.ReadOuterXml());
            Content = doc.DocumentElement;
        }
        
        public void WriteXml(XmlWriter writer)
        {
            Contract.Requires(writer != null);
            // The serializer has already written the start and end tags, so only the inner XML
            // goes out; attributes on the formula element are dropped on write.
            writer.WriteRaw(Content.InnerXml);
        } 

        #endregion
    }
}
