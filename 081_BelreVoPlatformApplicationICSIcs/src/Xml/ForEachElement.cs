/*
 * Maps a FOREACH loop entry: VAR and LIST attributes plus a PreFetch child holding the query.
 */
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
	public class ForEachElement
	{
		#region Private declarations

		private PreFetchElement preFetch;

		#endregion

		#region Public properties

		[XmlAttribute("VAR")]
		public string Var { get; set; }

		[XmlAttribute("LIST")]
		public string List { get; set; }

		/// <summary>
		/// PerFetch element which would evaluate the FQL query
		/// </summary>
		[XmlElement("PreFetch")]
		public PreFetchElement PreFetch
		{
			// Unlike FdsPropertyElement.PreFetch, this getter creates and keeps an instance, so it
			// never returns null.
			get { return preFetch ?? (preFetch = new PreFetchElement()); }
			set { preFetch = value; }
		}

		#endregion
	}
}
