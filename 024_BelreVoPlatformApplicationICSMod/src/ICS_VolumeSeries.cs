using BelreVo.Platform.Application.ICS.General;
using System;
using log4net;
using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;

namespace BelreVo.Platform.Application.ICS.Model
{
	public class ICS_VolumeSeries : ICS_Series
	{
		public double GetOutlierLimit()
		{
			// Returns 0.0 when the primary data source is missing or is not volume data.
			var volumeData = this.GetDefaultPrimaryDataSource() as ICS_VolumeData;
			if (volumeData == null)
            {
                return 0.0;
            }

			return volumeData.GetOutlierLimit();
		}

        public override void UpdateIndividualFrequency(FrequencySetting newFreq)
        {
			base.UpdateIndividualFrequency(newFreq);
            // Outliers are recomputed after the base frequency change, since new data can change
            // the limit; skipped when the parent is not a volume plot.
            var parent = base.Parent as ICS_VolumePlot;
            if (parent != null)
            {
                parent.HandleOutliers();
            }
        }

        // Required to dynamically change a series to certain types (needed for edit).
        public override bool IsEditable { get  { return true; } }
		public override bool IsDoubleClickable { get  { return true; } }

		public override bool IsPlotEnumerable { get { return true; } }

		internal ICS_VolumeSeries(ICS_State state, IDataGroup dataGroup, string seriesName, IList<string> daAttrs,
			string label, bool createData, SeriesInfo seriesInfo, 
			IcsDrawStyle drawStyle, EndOfLineLabelsType endOfLineLabels = EndOfLineLabelsType.None)
			:base(state, dataGroup, seriesInfo, seriesName, daAttrs, label, endOfLineLabels, drawStyle)
		{
            // Create Econ Members
			PopulateEconMembers();

			// need to update the UI for the change being made
			ObjectAttributes.ChangeUserAttribute(LabelPropertyName, GetLegendLabel());
		
			// Defaults to the fixed text Volume only when description or label is empty, then
			// refreshes the legend label to show them.
			if (createData) // for use by Template
			{
				if (String.IsNullOrEmpty(Description))
				{
					DescriptionFormatString = "Volume";
				}
				if (String.IsNullOrEmpty(Label))
				{
					LabelFormatString = Util.GetLabelString("Volume", true);
				}

				// need to update the UI for the change being made
				ObjectAttributes.ChangeUserAttribute(LabelPropertyName, GetLegendLabel());
			}

			// Runs last so the tooltip sees the final description and label.
			UpdateTooltip();			
		}
	}
}
