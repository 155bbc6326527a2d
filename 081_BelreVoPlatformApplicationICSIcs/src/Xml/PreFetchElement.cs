using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
    /// <summary>
    /// FQL API: This wrapping element provides the PreFetch directive for all FQL queries.
    /// </summary>
	public class PreFetchElement
	{
		#region Private declarations

		/// <summary>
		/// Unlike PreFetch on FdsPropertyElement, this getter creates an empty FQL element when
		/// none is set.
		/// </summary>
		private FqlElement fql;

		#endregion

		#region Public properties

        /// <summary>
        /// Query object
        /// </summary>
		[XmlElement("FQL")]
		public FqlElement Fql
		{
			get { return fql ?? (fql = new FqlElement()); }
			set { fql = value; }
		}

		#endregion
	}
}
