using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
	/// <summary>
	/// Represents series Object's variables (ID, Ticker, Descrioption, Currency, DefaultedCurrency, EndOfLineLabelsMode, Freq, Hide, Index, NeedsTicker)
	/// </summary>
	public class IcsVariablesElement
	{
		/// <summary>
		/// Object items repeat directly under ICSVariables with no wrapper.
		/// </summary>
		private IcsVariableElement[] values;

		#region Public properties

		/// <summary>
		/// Gets or sets the object list.
		/// </summary>
		/// <value>
		/// The object list.
		/// </value>
		[XmlElement("Object")]
		public IcsVariableElement[] Values
		{
			// Returns a fresh empty array when unset; it is not stored.
			get { return values ?? new IcsVariableElement[0]; }
			set { values = value; }
		}

		#endregion
	}
}
