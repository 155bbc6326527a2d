using BelreVo.Platform.Application.ICS.General;
using System.Collections.Generic;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model.SYVAREL.SyvarelContent
{
    /// <inheritdoc />
    /// <summary>
    /// A wrapper used to represent Spread charts.
    /// </summary>
    public class SpreadChartContent : BaseChartContent
    {
        /// <summary>
        /// Gets the spread option.
        /// </summary>
        public SpreadOption? SpreadOption;

        /// <summary>
        /// Gets the starting date.
        /// </summary>
        public ContextRelativeDate StartDate;
 
        /// <summary>
        /// Gets the ending date.
        /// </summary>
        public ContextRelativeDate EndDate;

        /// <summary>
        /// Gets the frequency.
        /// </summary>
        public FrequencySetting Frequency;

        /// <summary>
        /// Initializes a new instance of the <see cref="SpreadChartContent"/> class.
        /// </summary>
        /// <param name="chartType">Type of the chart.</param>
        public SpreadChartContent(ChartType chartType) : base(chartType)
        {
            SpreadOption = null;
            // Identifiers is given a value here, so the Identifiers == null test in
            // IsChartTypeContentEmpty only passes if something later clears it.
            Identifiers = new SpreadChartIdentifiers();
        }

        /// <inheritdoc />
        protected override void ExtractVariables(Dictionary<string, string> variables)
        {
            // Keys are gathered first and removed after the loop, because removing from a
            // dictionary while enumerating it throws.
            IList<string> varsUsed = new List<string>();
            foreach (var pair in variables)
            {
                switch (pair.Key)
                {
                    // Each recognised variable becomes a typed field; unrecognised keys stay in
                    // the dictionary for the caller to use.
                    case "varSD":
                        StartDate = new ContextRelativeDate(pair.Value);
                        varsUsed.Add("varSD");
                        break;

                    case "varED":
                        EndDate = new ContextRelativeDate(pair.Value);
                        varsUsed.Add("varED");
                        break;

                    case "varFRQ":
                        // GetOrCreate may hand back a shared instance for a repeated frequency
                        // value, so it should not be changed in place.
                        Frequency = FrequencySetting.GetOrCreate(pair.Value);
                        varsUsed.Add("varFRQ");
                        break;
                }
            }

            foreach (var used in varsUsed)
            {
                // Removing handled keys stops them from being applied a second time as plain chart
                // variables.
                variables.Remove(used);
            }
        }

        /// <inheritdoc />
        protected override bool IsChartTypeContentEmpty() => 
            SpreadOption == null &&
            StartDate == null && 
            EndDate == null && 
            Frequency == null &&
            Identifiers == null;
    }
}
