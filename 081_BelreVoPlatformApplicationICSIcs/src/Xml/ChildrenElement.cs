using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
	/// <summary>
	/// ChildId and FOREACH items repeat unwrapped under FDSChildren and may be mixed in one list.
	/// </summary>
	public class ChildrenElement
	{
		#region Private declarations

		private XString[] childIds;
		private ForEachElement[] forEach;

		#endregion

		#region Public properties

		/// <summary>
		/// Gets or sets the child_id string.
		/// </summary>
		/// <value>
		/// The child id string.
		/// </value>
		[XmlElement("ChildId")]
		public XString[] ChildIDs
		{
			get { return childIds ?? new XString[0]; }
			set { childIds = value; }
		}

		[XmlElement("FOREACH")]
		public ForEachElement[] ForEach
		{
			get { return forEach ?? new ForEachElement[0]; }
			set { forEach = value; }
		}

		#endregion
	}
}
