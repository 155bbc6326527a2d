/*
 * Builds an ICS_Series from a template series that is not an annotation, as a chain of steps that
 * each end the attempt on failure. The steps are: check the series and resolve its variable,
 * validate its user attributes, work out its behavior and data children, and upgrade both for
 * vector components. After that it builds the label and draw style manager, creates the series
 * through the factory, and initializes it with any values queued to become technical parameters.
 * Failures return false with a null output and are not thrown. The constructor's maps and chart
 * objects are only read and are shared by every call.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.Documents;
using log4net;

namespace BelreVo.Platform.Application.ICS.Model.TemplatizerHelpers.SeriesDeserializer
{
	internal sealed class AlvatecChartTemplateSeriesDeserializer : ISeriesDeserializer<AlvatecChartTemplateSeriesDeserializerInput>
	{
		private static readonly ILog Log = LogManager.GetLogger(typeof(AlvatecChartTemplateSeriesDeserializer));
		private readonly ICS_Chart _chart;
		private readonly ChartTemplate _chartTemplate;
		private readonly ICS_State _state;
		private readonly IDictionary<string, IcsVariable> _icsVariableMap;
		private readonly IDictionary<string, SeriesInfo> _icsSeriesInfoMap;
		private readonly IDictionary<string, IDictionary<string, ICS_Data>> _seriesAndChildIdToDataMap;
		/// <summary>
		/// Keyed by the name of the created series. A series with no entry gets an empty dictionary
		/// of technical parameters.
		/// </summary>
		private readonly IDictionary<string, IDictionary<string, string>> _seriesValuesToBeUpgradedToTechnicalParams;
		private readonly FdsChartToIcsSeriesDataMap _alvatecChartHierarchyAndSeriesToDataMap;
		/// <summary>
		/// Passed on to the state gatherer, the factory and the initializer.
		/// </summary>
		private readonly bool _isPrototypeTemplate;
		private readonly ILabelProvider _labelProvider;
		private readonly ChartingFeatureCollection _featureCollection;

		public AlvatecChartTemplateSeriesDeserializer(ICS_Chart chart,
			ChartTemplate chartTemplate,
			ICS_State state,
			IDictionary<string, IcsVariable> icsVariableMap,
			IDictionary<string, SeriesInfo> icsSeriesInfoMap,
			IDictionary<string, IDictionary<string, ICS_Data>> seriesAndChildIdToDataMap,
			IDictionary<string, IDictionary<string, string>> seriesValuesToBeUpgradedToTechnicalParams,
			FdsChartToIcsSeriesDataMap alvatecChartHierarchyAndSeriesToDataMap,
			ILabelProvider labelProvider,
			ChartingFeatureCollection featureCollection,
			bool isPrototypeTemplate)
		{
			Contract.Requires(chart != null);
			Contract.Requires(chartTemplate != null);
			Contract.Requires(state != null);
			Contract.Requires(icsVariableMap != null);
			Contract.Requires(icsSeriesInfoMap != null);
			Contract.Requires(seriesAndChildIdToDataMap != null);
			Contract.Requires(alvatecChartHierarchyAndSeriesToDataMap != null);
			Contract.Requires(labelProvider != null);
			Contract.Requires(featureCollection != null);

			// Set internal properties
			_chart = chart;
			_chartTemplate = chartTemplate;
			_state = state;
			_icsVariableMap = icsVariableMap;
			_isPrototypeTemplate = isPrototypeTemplate;
			_icsSeriesInfoMap = icsSeriesInfoMap;
			_seriesAndChildIdToDataMap = seriesAndChildIdToDataMap;
			_seriesValuesToBeUpgradedToTechnicalParams = seriesValuesToBeUpgradedToTechnicalParams;
			_alvatecChartHierarchyAndSeriesToDataMap = alvatecChartHierarchyAndSeriesToDataMap; // need this for vector series in alvatec chart apps
			_labelProvider = labelProvider;
			_featureCollection = featureCollection;
		}

		/// <summary>
		/// The order matters: the variable and attribute checks run before any children are
		/// gathered, and the series info and children must be upgraded before the label is
		/// computed, because the label uses the upgraded behavior.
		/// </summary>
		public bool TryDeserializeSeries(AlvatecChartTemplateSeriesDeserializerInput input, out ICS_Series icsSeries)
		{
			// Guard Clause
			if (!SanityCheck(input.Series) || TemplatizerUtils.IsAnnotation(input.Series.Name))
			{
				// Annotation series are rejected here and go through the custom annotation
				// deserializer instead.
				return Fail(out icsSeries);
			}

			var state = new SeriesStateGatherer(input.Series, _icsVariableMap, _chart.IsNew, _isPrototypeTemplate);
			// Guard Clause
			if (state.IcsVariable == null)
			{
				// The series cannot be built when its variable does not resolve through the
				// variable map.
				return Fail(out icsSeries);
			}
			// Guard Clause
			if (!SeriesDeserializationAttributeValidator.AreAttributesValid(input.Series, state.UserAttributes, _chart))
			{
				// Invalid user attributes for this chart end the attempt without logging.
				return Fail(out icsSeries);
			}

			//The end of line labels are done at the series level.
			var seriesEndOfLineLabels = GetEndOfLineLabels(state.IcsVariable);

			// Need to upgrade the series info and children list more than once if a vector series
			var seriesInfo = new SeriesInfo(SeriesDeserializerHelper.GetSeriesBehaviorFromSeriesInTemplate(input.Series, _icsSeriesInfoMap, _icsVariableMap, _state));
			// Null when the chart options have no series of this name. The null is still passed to
			// the children gatherer and the initializer.
			IcsSeries series = GetIcsSeries(_chartTemplate, input.Series.Name);
			IEnumerable<ICS_Data> dataChildren;
			// Guard Clause
			if (!SeriesChildrenGatherer.TryGetChildren(_chartTemplate, _seriesAndChildIdToDataMap, _alvatecChartHierarchyAndSeriesToDataMap, series, input.Series, out dataChildren))
			{
				// Fails when the children cannot be gathered from the template, the id map or the
				// hierarchy map.
				return Fail(out icsSeries);
			}


			//Get the updated series info for each series vector component, if exists.  For non-vector components, will be the same as this series info
			var seriesInfoUpgraderResult = SeriesInfoUpgrader.UpgradeSeriesInfoAndCalculateNewDataChildren(_chartTemplate, input.DrawingTools, seriesInfo, dataChildren, input.Series, _alvatecChartHierarchyAndSeriesToDataMap, _state, _chart, _seriesAndChildIdToDataMap);
			seriesInfo = seriesInfoUpgraderResult.SeriesInfo;
			dataChildren = seriesInfoUpgraderResult.DataChildren;

			// Uses the upgraded behavior, so a vector component can get a different label from the
			// series it came from.
			var label = _labelProvider.GetLabel(state.Label, state.UserAttributes, seriesInfo.Behavior);

			// Create draw style manager
			var manager = DeserializeDrawStyleManager(_chartTemplate, input.Series);

			// try to create the ICS_Series object.
			if (!TryCreateIcsSeries(_state, seriesInfo, input.Series.Name, state.UserAttributes, dataChildren, label, input.DrawingTools, _chart.XAxis, manager, seriesEndOfLineLabels, out icsSeries))
			{
				// Returns false and leaves icsSeries as the factory set it.
				return false;
			}

			// Initialize series
			if (icsSeries != null)
			{
				// get values to upgrade.  If there are none...create an empty dictionary
				IDictionary<string, string> technicalParameters;
				// Looked up by the created series' name, which can differ from the template name
				// because the factory is asked to make names unique.
				if (!_seriesValuesToBeUpgradedToTechnicalParams.TryGetValue(icsSeries.Name, out technicalParameters))
				{
					technicalParameters = new Dictionary<string, string>();
				}

				SeriesInitializer.InitializeSeries(icsSeries, input.Series, state.IcsVariable, series, _state, _featureCollection, technicalParameters, input.UseTemplateTicker, state.Axis, _isPrototypeTemplate);
				return true;
			}

			// Reached only when the factory reports success but gives back a null series.
			Log.ErrorFormat("Could not deserialize series: {0}", input.Series.Name);
			return Fail(out icsSeries);
		}

		public override string ToString()
		{
			var seriesToString = "ALVATEC-Chart Template Series Deserializer";
			Contract.Ensures(seriesToString != null, "Contract.Result<string>() != null");
			return seriesToString;
		}

		/// <summary>
		/// Keeps every early return as a single line that nulls the output.
		/// </summary>
		private static bool Fail(out ICS_Series series)
		{
			series = null;
			return false;
		}

		/// <summary>
		/// Ensures the later steps can read Name, Attributes and ChildIds without null checks.
		/// </summary>
		private static bool SanityCheck(Series series)
		{
			// Do not allow names or attributes to be null
			return series != null
				&& series.Name != null
				&& series.Attributes != null
				&& series.ChildIds != null;
		}

		private static EndOfLineLabelsType GetEndOfLineLabels(IcsVariable variable)
		{
			Contract.Requires(variable != null);

			// A variable with no end-of-line label setting yields None.
			return variable.EndOfLineLabels ?? EndOfLineLabelsType.None;
		}

		private static IcsSeries GetIcsSeries(ChartTemplate chartTemplate, string seriesName)
		{
			Contract.Requires(chartTemplate != null);
			Contract.Requires(seriesName != null);

			// Null when the template's chart options do not define the series.
			return chartTemplate.ICSChartOptions.TryGetSeries(seriesName, out var result) ? result : null;
		}

		/// <summary>
		/// Deserializes a <code>IDrawStyleManager</code> form the series and the style hierarchy.
		/// </summary>
		/// <param name="template">The template.</param>
		/// <param name="series">The series.</param>
		/// <returns>A <code>IDrawStyleManager</code> if one is present; <code>null</code> otherwise.</returns>
		private static IDrawStyleManager DeserializeDrawStyleManager(ChartTemplate template, Series series)
		{
			Contract.Requires(template != null);
			Contract.Requires(series != null);

			// A missing or undeserializable manager gives null, and that null is passed on to the
			// factory.
			return DrawStyleManagerDeserializer.TryDeserializeDrawStyleManager(template, series, out var manager) ? manager : null;
		}

		/// <summary>
		/// Copies the attributes, children and drawing tools into lists for the factory and asks it
		/// to make the series name unique. The method's result is the factory's result.
		/// </summary>
		private bool TryCreateIcsSeries(ICS_State state,
			SeriesInfo seriesInfo,
			string seriesName,
			IEnumerable<string> attributes,
			IEnumerable<ICS_Data> children,
			string label,
			IEnumerable<SeriesDrawingData> drawingTools,
			IXAxis xAxis,
			IDrawStyleManager manager,
			EndOfLineLabelsType seriesEndOfLineLabels,
			out ICS_Series series)
		{
			Contract.Requires(state != null);
			Contract.Requires(seriesInfo != null);
			Contract.Requires(attributes != null);
			Contract.Requires(children != null);
			Contract.Requires(label != null);
			Contract.Requires(drawingTools != null);
			Contract.Requires(xAxis != null);

			// We need to be able to create the series object
			if (!ICS_Factories.TryCreateSeriesObject(state, seriesInfo, seriesName, attributes.ToList(), children.ToList(),
				label, false, drawingTools.ToList(), xAxis,
				seriesEndOfLineLabels, ICS_Factories.SeriesNameOption.EnsureUniqueName, manager, _isPrototypeTemplate, out series))
			{
				return false;
			}

			return true;
		}
	}
}
