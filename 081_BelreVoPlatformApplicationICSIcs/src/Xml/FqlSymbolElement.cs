using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
    /// <summary>
    /// FQL API: Description of query cross products
    /// </summary>
	public class FqlSymbolElement
	{
		#region Private declarations

		/// <summary>
		/// Reading Var creates an empty Var element, which is then written out.
		/// </summary>
		private FqlVarElement var;

		#endregion

		#region Public properties
		
        /// <summary>
        /// FQL API: Contains variable declarations and the issue CSV input string
        /// </summary>
		[XmlElement("Var")]
		public FqlVarElement Var
		{
			// The field name var is legal because var is only a contextual keyword in C#.
			get { return var ?? (var = new FqlVarElement()); }
			set { var = value; }
		}

		#endregion
	}
}
