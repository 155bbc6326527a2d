using BelreVo.Platform.Application.ICS.General;
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.Model.SYVAREL.SyvarelContent
{
    /// <summary>
    /// Contains part of the SYVAREL Content model. This class is used by <see cref="PlotContent"/>.
    /// </summary>
    public class SeriesContent
    {
        /// <summary>
        /// Gets the name of the series.
        /// </summary>
        public string Name;

        /// <summary>
        /// Gets the formula specified in the Syvarel file.
        /// </summary>
        /// <remarks>This is not formatted for any <see cref="SeriesMode"/>, it is presented as the string
        /// specified from in the Syvarel File. It will always end in a semi-colon.</remarks>
        public readonly string Formula;

        /// <summary>
        /// Gets the children of this element which are named 'data'.
        /// These elements specify the backing data for the formula.
        /// </summary>
        public readonly IEnumerable<DataContent> DataChildren;

        /// <summary>
        /// Gets the 'color' element specified for this series (if any).
        /// </summary>
        public readonly DataContent ColorChild;

        /// <summary>
        /// Gets the attributes specified in the 'x' element.
        /// </summary>
        public readonly Dictionary<string, string> XAttributes;

        /// <summary>
        /// Gets the attributes specified in the 'y' element.
        /// </summary>
        public readonly Dictionary<string, string> YAttribtues;

        /// <summary>
        /// Gets a value indicating whether or not this series needs a ticker.
        /// </summary>
        public readonly bool NeedsTicker;

        /// <summary>
        /// Gets the type of the series.
        /// </summary>
        public readonly string Type;

        /// <summary>
        /// Gets a user specified indexing setting on the chart. If this is absent, then the reference setting is used.
        /// </summary>
        public bool? Index;

        /// <summary>
        /// Gets the <see cref="CompareMode"/> to set the series to.
        /// </summary>
        public bool? Compare;

        /// <summary>
        /// Gets a user specified setting for relative mode.
        /// </summary>
        public bool? Relative;

        /// <summary>
        /// Gets a user specified setting to hide the series. This is only used for 
        /// color series (see <see cref="RegionContent.ColorSeries"/>). The other series
        /// will have it's visibility enabled or disabled by the color series. 
        /// </summary>
        public bool? Hide;

        /// <summary>
        /// Gets a user specified setting which determines if this series should calculate its 
        /// frequency, or if it should always use the frequency option that was selected in the chart.
        /// </summary>
        public bool? SupportsFiscalFrequency;

        /// <summary>
        /// Gets any user specified attributes on the series.
        /// </summary>
        public Dictionary<string, string> Attributes;

        /// <summary>
        /// Gets the frequency specified for the series.
        /// </summary>
        public FrequencySetting Frequency;

        /// <summary>
        /// Gets the <see cref="AxisType"/> the series is associated with.
        /// </summary>
        public AxisType? AxisType;

        /// <summary>
        /// Gets the user specified <see cref="IcsDrawStyle"/> for the series.
        /// </summary>
        public IcsDrawStyle DrawStyle;

        /// <summary>
        /// Gets the user specified annotations to draw on the series.
        /// </summary>
        public IEnumerable<string> Annotations;

        /// <summary>
        /// Gets the user specified <see cref="DrawingToolContent"/>s to draw on the series.
        /// </summary>
        public IEnumerable<DrawingToolContent> DrawingTools;

        /// <summary>
        /// Gets a formula gets used to color lines based on supplemental data.
        /// </summary>
        public string ColorThreshould;

        /// <summary>
        /// The semi-color character which delimits the formula, name and data.
        /// </summary>
        private const char Delimiter = ';';

        /// <summary>
        /// True if this content was made with the empty constructor.
        /// </summary>
        private readonly bool _requiredContentIsEmpty;

        /// <summary>
        /// Initializes a new instance of the <see cref="SeriesContent"/> class.
        /// </summary>
        /// <param name="formula">The formula.</param>
        /// <param name="name">The name.</param>
        /// <param name="dataChildren">The data children.</param>
        /// <param name="colorChild">The color child.</param>
        /// <param name="xAttrs">The x attributes.</param>
        /// <param name="yAttrs">The y attributes.</param>
        /// <param name="needsTicker">if set to <c>true</c> [needs ticker].</param>
        public SeriesContent(
            string formula,
            string name,
            IEnumerable<DataContent> dataChildren,
            DataContent colorChild,
            Dictionary<string, string> xAttrs,
            Dictionary<string, string> yAttrs,
            bool needsTicker = true)
        {
            // The formula must be non-empty because it is always given a trailing delimiter and a
            // series without one has nothing to plot; the data children may be empty but not null.
            Contract.Requires(!string.IsNullOrEmpty(formula));
            Contract.Requires(dataChildren != null);

            Formula = SanitizeFormula(formula);
            // Only these three exact capitalised words are lowered, so "RegionA" becomes "regionA"
            // while "REGION" is left unchanged; a null name throws here.
            Name = name.Replace("Region", "region").Replace("News", "news").Replace("Annotation", "annotation");
            DataChildren = dataChildren;
            ColorChild = colorChild;
            // Missing x or y attribute sets become empty dictionaries so callers can read them
            // without null checks.
            XAttributes = xAttrs ?? new Dictionary<string, string>();
            YAttribtues = yAttrs ?? new Dictionary<string, string>();
            NeedsTicker = needsTicker;
            // Content built from a formula is never treated as empty, even when every optional
            // setting stays null.
            _requiredContentIsEmpty = false;

            // This runs last so every optional setting starts as null or an empty collection,
            // whichever constructor was used.
            InitializeWithDefault();
        }

        /// <summary>
        /// Sanitizes the formula to end in a semi-color.
        /// </summary>
        /// <param name="formula">The formula.</param>
        /// <returns>A copy of the formula which ends in a semi-colon.</returns>
        private static string SanitizeFormula(string formula)
        {
            // LastOrDefault yields '\0' for an empty string, so an empty formula would become ";"
            // rather than fail here.
            if (!formula.LastOrDefault().Equals(';'))
            {
                // For example "Close(FDS)" becomes "Close(FDS);", while "Close(FDS);" is returned
                // unchanged.
                return formula + ';';
            }

            return formula;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SeriesContent"/> class.
        /// </summary>
        /// <param name="type">The type.</param>
        public SeriesContent(string type)
        {
            Contract.Requires(!string.IsNullOrEmpty(type));
            // Formula, Name and the x/y attributes stay null on this path, so code reading them
            // must allow for a type-only series.
            Type = type;
            _requiredContentIsEmpty = false;

            InitializeWithDefault();
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SeriesContent"/> class.
        /// </summary>
        public SeriesContent()
        {
            // Only this constructor can yield true from IsEmpty, because it carries no formula or
            // type.
            _requiredContentIsEmpty = true;
            InitializeWithDefault();
        }

        /// <summary>
        /// Determines whether this content is empty.
        /// </summary>
        /// <returns>
        ///   <c>true</c> if this <see cref="SeriesContent"/> is empty; otherwise, <c>false</c>.
        /// </returns>
        internal bool IsEmpty()
        {
            // The collection checks rely on InitializeWithDefault having set them; if any of them
            // is later set to null, Any() throws.
            return _requiredContentIsEmpty &&
                AxisType == null &&
                DrawStyle == null &&
                Frequency == null &&
                Index == null &&
                Compare == null &&
                Relative == null &&
                Hide == null &&
                SupportsFiscalFrequency == null &&
                string.IsNullOrEmpty(ColorThreshould) &&
                !Annotations.Any() &&
                !DrawingTools.Any() &&
                !Attributes.Any();
        }

        /// <summary>
        /// Initializes this instance with default.
        /// </summary>
        private void InitializeWithDefault()
        {
            DrawStyle = null;
            AxisType = null;
            Frequency = null;
            Index = null;
            Compare = null;
            Relative = null;
            Hide = null;
            SupportsFiscalFrequency = null;
            // An empty string, not null, so IsEmpty can test it with IsNullOrEmpty in the same way
            // as a threshold that was blanked.
            ColorThreshould = string.Empty;
            Annotations = new List<string>();
            DrawingTools = new List<DrawingToolContent>();
            Attributes = new Dictionary<string, string>();
        }
    }
}
