/*
 * Maps one plot: an ID attribute, attribute and application attribute lists each wrapped in its
 * own container, and a Children section created on first read.
 */
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
	public class FdsPlotElement
	{
		#region Private declarations

		private XString[] attributes;
		private XString[] appAttributes;
		private ChildrenElement children;

		#endregion

		#region Public properties

		[XmlAttribute("ID")]
		public string Id { get; set; }

		// ReSharper disable once InconsistentNaming
		[XmlArrayItem("Attr"), XmlArray("FDSAttributes")]
		public XString[] Attributes
		{
			get { return attributes ?? new XString[0]; }
			set { attributes = value; }
		}
        
		// ReSharper disable once InconsistentNaming
		[XmlArray("FDSAppAttributes"), XmlArrayItem("Attr")]
		public XString[] AppAttributes
		{
			get { return appAttributes ?? new XString[0]; }
			set { appAttributes = value; }
		}

		[XmlElement("FDSChildren")]
		public ChildrenElement Children
		{
			// The serializer reads this getter too, so an FDSChildren element is written even when
			// nothing was set.
			get { return children ?? (children = new ChildrenElement()); }
			set { children = value; }
		}

		#endregion
	}
}
