/*
 * Builds a linear chart series: the constructor calls PopulateEconMembers, then falls back to the
 * series info's short name when the description or label is still empty after the base
 * constructor. The legend label is then written into the object attributes and the tooltip is
 * rebuilt, so both reflect those defaults.
 */
using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.DrawStyles;

namespace BelreVo.Platform.Application.ICS.Model
{
	/// <summary>
	/// Class that represents a Linear Series
	/// </summary>
	public class ICS_LinearSeries : ICS_Series
	{
		// Required to dynamically change a series to certain types (needed for edit).
		public override bool IsEditable { get { return true; } }
		public override bool IsDoubleClickable { get { return true; } }
		public override bool IsPlotEnumerable { get { return true; } }

		//  Methods

	    internal ICS_LinearSeries(ICS_State state, IDataGroup dataGroup, SeriesInfo info, string seriesName,
		    IList<string> daAttrs, string label, IcsDrawStyle icsDrawStyle, IXAxis axis, EndOfLineLabelsType endOfLineLabels = EndOfLineLabelsType.None) : base(state, dataGroup, info, seriesName, daAttrs, 
                label, endOfLineLabels, icsDrawStyle, axis)
		{
            // Create Econ Members
			PopulateEconMembers();

			// One short name feeds both fallbacks, and only the format strings are set, each only
			// when its matching value is empty.
			var shortName = m_seriesInfo.getShortName();
			if (string.IsNullOrEmpty(Description))
			{
				DescriptionFormatString = shortName;
			}
			if (string.IsNullOrEmpty(Label))

			{
				// Util.GetLabelString is passed NeedsTicker along with the short name.
				LabelFormatString = Util.GetLabelString(shortName, NeedsTicker);
			}

			// Create Tooltip		
			ObjectAttributes.ChangeUserAttribute(LabelPropertyName, GetLegendLabel());
			UpdateTooltip();
		}
	}
}
