/*
 * Base for chart content built from directives. Shared optional settings start unset, and
 * subclasses decide how variables are pulled out and when their own content counts as empty.
 * IsEmpty combines both parts, so content is empty only when nothing shared or type-specific was
 * set.
 */
using System.Collections.Generic;
using System.Linq;

using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Axis;

namespace BelreVo.Platform.Application.ICS.Model.SYVAREL.SyvarelContent
{
    public abstract class BaseChartContent
    {
        public Dictionary<string, string> Attributes;
        public YAxisPosition? PrimaryYAxis;
        public StatsDisplayType? StatsDisplayType;
        public LabelPosition? LabelPosition;
        public ChartIdentifiers Identifiers;

        public IEnumerable<KeyValuePair<string, string>> Variables { get; private set; }

        public readonly ChartType ChartType;

        protected BaseChartContent(ChartType type)
        {
            ChartType = type;

            Attributes = new Dictionary<string, string>();

            PrimaryYAxis = null;
            StatsDisplayType = null;
            LabelPosition = null;

            Variables = new Dictionary<string, string>();

            Identifiers = null;
        }

        /// <summary>
        /// The subclass extraction runs first on the same dictionary, so it may remove the entries
        /// it consumed. Variables then refers to that dictionary itself, holding only what was
        /// left.
        /// </summary>
        public void SetVariables(Dictionary<string, string> vars)
        {
            ExtractVariables(vars);
            Variables = vars;
        }

        public bool IsEmpty()
        {
            return !Attributes.Any() &&
                !Variables.Any() &&
                !PrimaryYAxis.HasValue &&
                !StatsDisplayType.HasValue &&
                !LabelPosition.HasValue &&
                Identifiers == null &&
                IsChartTypeContentEmpty();
        }

        protected abstract bool IsChartTypeContentEmpty();

        protected abstract void ExtractVariables(Dictionary<string, string> variables);
    }

    public class ChartIdentifiers
    {
        public IEnumerable<string> PrimaryTickers;
    }
}
