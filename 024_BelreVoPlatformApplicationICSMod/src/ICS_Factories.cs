/*
 * Builds the chart model's objects (data items, series of several kinds, drawing-tool series,
 * plots, charts and annotations) from descriptors, series definitions and attribute lists, all
 * through static methods that take the shared ICS_State. CreateSeriesObject wraps
 * TryCreateSeriesObject and throws on failure, and CreateSLSeriesObject and CopySeriesObject both
 * build on it before adjusting frequency, ticker, mode, draw style and axis. When series data must
 * be created, CreateDataFromBehavior makes one data object per data source reference through the
 * CreateDataObject overload chain and groups them. Draw style is read from an attribute
 * dictionary, and the draw style entry is removed once the style is taken, so the later
 * per-attribute dispatch does not apply it again. Several creators raise a SeriesMenuChangedArgs
 * event on the chart once the new object is complete.
 */
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.LoggerExtensions;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Drawings;
using BelreVo.Platform.Application.ICS.General.IcsPluginFramework;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.ChartTypes.YieldCurve;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.Drawings;
using BelreVo.Platform.Application.ICS.Model.HorizontalZoom;
using BelreVo.Platform.Application.ICS.Model.Property;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.Utilities;
using BelreVo.Platform.WelleDor;
using log4net;
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Windows;
using BelreVo.Interop.WelleDor;
using FdsChartUtilities = BelreVo.Platform.Application.ICS.Utilities.FdsChartUtilities;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// Holds no instance state: every member shown is static and works only on the ICS_State and
    /// the arguments passed in, apart from the shared logger.
    /// </summary>
    public class ICS_Factories
    {
        /// <summary>
        /// Used for the warnings and errors logged when series creation gives up, and as the logger
        /// through which CreateSeriesObject raises its exception.
        /// </summary>
        private static readonly ILog Log = LogManager.GetLogger(typeof (ICS_Factories));

        /// <summary>
        /// Create a Data Object
        /// </summary>
        /// <param name="state">State object</param>
        /// <param name="descriptor">Descriptor (definition) for the data</param>
        /// <param name="parentName">Name of the parent (used as part of the data object name)</param>
        /// <param name="xAxis">The X axis associated with this data.</param>
        /// <param name="isTransformable">Whether the data can be transformed into a Y axis FQL</param>
        /// <returns>The data object</returns>
        public static ICS_Data CreateDataObject(ICS_State state, DataSourceDescriptor descriptor, string parentName, IXAxis xAxis, bool isTransformable)
        {
            // Uses the descriptor's own FQL item as the original FQL, then goes through the
            // overload that derives data names from parentName.
            return CreateDataObject(state, descriptor, parentName,
                                    descriptor.Definition.FqlDataItem, xAxis, isTransformable);
        }

        /// <summary>
        /// Same as above, but for callers that already hold the generated name info, so no names
        /// are derived here.
        /// </summary>
        public static ICS_Data CreateDataObject(ICS_State state, DataSourceDescriptor descriptor, FdsChartDataNameInfo fdsChartDataNames, IXAxis xAxis, bool isTransformable)
        {
            return CreateDataObject(state, descriptor, fdsChartDataNames,
                                    descriptor.Definition.FqlDataItem, xAxis, isTransformable);
        }

        public static ICS_Data CreateDataObject(ICS_State state, DataSourceDescriptor descriptor, string parentName,FqlDataItemDefinitions originalFql, IXAxis xAxis, bool isTransformable)
        {
            // The data names come from the parent name plus the descriptor's definition; the rest
            // of the work happens in the full overload.
            FdsChartDataNameInfo fdsChartDataNames = ICS_Data.GenerateAlvatecChartDataNames(parentName, descriptor.Definition);
            return CreateDataObject(state, descriptor, fdsChartDataNames, originalFql, xAxis, isTransformable);
        }

        public static ICS_Data CreateDataObject(ICS_State state, DataSourceDescriptor descriptor, FdsChartDataNameInfo fdsChartDataNames,
                                                FqlDataItemDefinitions originalFql, IXAxis xAxis, bool isTransformable)
        {
            // These preconditions cover the arguments only; descriptor.Definition is dereferenced
            // below without its own check.
            Contract.Requires(state != null);
            Contract.Requires(descriptor != null);
            Contract.Requires(fdsChartDataNames != null);
            Contract.Requires(originalFql != null);
            Contract.Requires(xAxis != null);

            ICS_Data data;
            // Exact, case-sensitive string match on the data item id picks the subclass; "price"
            // in lower case would fall through to plain ICS_Data. The price and volume
            // constructors are not given isTransformable, so the flag only reaches the generic
            // branch.
            if (descriptor.Definition.DataItemId == "Price")
            {
                data = new ICS_PriceData(state, descriptor, fdsChartDataNames, originalFql, xAxis);
            }
            else if (descriptor.Definition.DataItemId == "Volume")
            {
                data = new ICS_VolumeData(state, descriptor, fdsChartDataNames, originalFql, xAxis);
            }
            else
            {
                data = new ICS_Data(state, descriptor, fdsChartDataNames, originalFql, isTransformable, xAxis);
            }
                
            // Type is set after construction from the same id in all three branches, so a price
            // data object ends up with Type "Price".
            data.Type = descriptor.Definition.DataItemId;

            return data;
        }

        /// <summary>
        /// Controls how TryCreateSeriesObject and CreateCompSeriesObject treat the requested name;
        /// None passes it through unchanged, with no uniqueness check.
        /// </summary>
        public enum SeriesNameOption
        {
            None,
            /// <summary>
            /// If there's no series and no document open then use the series name provided. 
            /// Else provide a new unique name that uses that series name as base name.
            /// </summary>
            EnsureUniqueName,

            /// <summary>
            /// Always provide a new unique name that uses the specified series name as base.
            /// </summary>
            AlwaysGenerateName
        }

        /// <summary>
        /// Returns false, with series left null, when seriesInfo is null, when a drawing matching
        /// the name is not series-based, or when a draw style cannot be ensured. Steps run in
        /// order: settle the name, look for a matching drawing, build the series by kind, attach
        /// drawings, set frequency, check the draw style, dispatch the leftover attributes, then
        /// apply the plot mode transformation.
        /// </summary>
        public static bool TryCreateSeriesObject(ICS_State state, SeriesInfo seriesInfo, string seriesName,
                                                      IList<string> daAttrs, IList<ICS_Data> daChildren,
                                                      string label, bool createData, IList<SeriesDrawingData> drawings,
                                                      IXAxis xAxis,
                                                      EndOfLineLabelsType endOfLineLabels,
                                                      SeriesNameOption seriesNameOption,
                                                      IDrawStyleManager drawStyleManager,
                                                      bool creatingSeriesFromPrototypeDocument,
                                                      out ICS_Series series)
        {
            // The out value is only assigned again at the very end, so every false return hands
            // the caller null.
            series = null;
            if (seriesInfo == null)
            {
                Log.Warn("null seriesinfo");
                return false;
            }           

            bool ensureUniqueName = seriesNameOption == SeriesNameOption.EnsureUniqueName;
            bool alwaysMakeNewUniqueSeriesName = seriesNameOption == SeriesNameOption.AlwaysGenerateName;

            if (ensureUniqueName || alwaysMakeNewUniqueSeriesName)
            {
                // The name is settled before the drawing lookup, so drawings are matched against
                // the generated name; if the generator changes "Close" to "Close 2", a drawing
                // named "Close" no longer matches and a regular series is built instead.
                seriesName = SeriesNameGenerator.GenerateUniqueFdsChartSeriesName(state, state.GetIcsChart(), seriesName, alwaysMakeNewUniqueSeriesName);
            }

            SeriesDrawingData foundDrawingData = null;
            DrawingTools toolType = DrawingTools.Unknown;
            if (drawings != null)
            {
                // The loop does not stop at the first match: the last matching drawing wins, and
                // any matching drawing whose tool is not series-based ends the whole call with
                // false.
                foreach (var drawing in drawings)
                {
                    if (drawing != null && drawing.Name == seriesName)
                    {
                        foundDrawingData = drawing;
                        if (DrawingToolBehaviors.GetBehavior(foundDrawingData.ToolType).IsSeriesBased)
                        {
                            toolType = drawing.ToolType;
                        }
                        else
                        {
                            Log.Warn(string.Format("Tried to create a seriesObject using invalid drawing tool: {0}", foundDrawingData.ToolType.GetDescription()));
                            return false;
                        }
                    }
                }
            }

            // The dictionary is a working copy of daAttrs; the draw style helpers remove their key
            // from it, while the constructors below still receive the original daAttrs list.
            var attributes = FdsChartUtilities.GenerateAttributeDictionary(daAttrs);

            ICS_Series newSeries = null;
            // Used as the series data when no data is created here, and as the data for the
            // drawing-tool series, which never build their own.
            var dataGroup = DataGroupTransitionScaffolding.ConvertFromObjectsToDataDoNotUse(daChildren);

            if (foundDrawingData != null)
            {
                // The drawing data itself gets the unique name injected, and drawingName is read
                // only after this, so the constructors see the injected name.
                if (ensureUniqueName || alwaysMakeNewUniqueSeriesName)
                {
                    SeriesNameGenerator.GenerateAndInjectUniqueDrawingToolFdsChartSeriesName(state, state.GetIcsChart(), foundDrawingData, alwaysMakeNewUniqueSeriesName);
                }
                var drawingName = foundDrawingData.Name;
                // Each case passes the found drawing data on; QuadrantLines, TironeLevels and
                // TextBox need a specific drawing-data subtype and break without building a series
                // when the cast fails.
                switch (toolType)
                {
                    case DrawingTools.Average:
                        newSeries = new AverageSeries(state, dataGroup, seriesInfo.getSeriesId(), drawingName, daAttrs, label, foundDrawingData, xAxis);
                        break;
                    case DrawingTools.StandardDeviation:
                        newSeries = new StandardDeviationSeries(state, dataGroup, seriesInfo.getSeriesId(), drawingName, daAttrs, label, foundDrawingData, xAxis);
                        break;
                    case DrawingTools.Median:
                        newSeries = new MedianSeries(state, dataGroup, seriesInfo.getSeriesId(), drawingName, daAttrs, label, foundDrawingData, xAxis);
                        break;
                    case DrawingTools.RegressionLine:
                        newSeries = new RegressionSeries(state, dataGroup, seriesInfo.getSeriesId(), drawingName, daAttrs, label, foundDrawingData, xAxis);
                        break;
                    case DrawingTools.QuadrantLines:
                        var movableSeriesDrawingDataQL = foundDrawingData as MovableSeriesDrawingData;
                        if (movableSeriesDrawingDataQL == null)
                        {
                            break;
                        }
                        newSeries = new QuadrantLinesSeries(state, dataGroup, seriesInfo.getSeriesId(), drawingName, daAttrs, label, movableSeriesDrawingDataQL, xAxis);
                        break;
                    case DrawingTools.TironeLevels:
                        var movableSeriesDrawingDataTL = foundDrawingData as MovableSeriesDrawingData;
                        if (movableSeriesDrawingDataTL == null)
                        {
                            break;
                        }
                        newSeries = new TironeLevelsSeries(state, dataGroup, seriesInfo.getSeriesId(), drawingName, daAttrs, label, movableSeriesDrawingDataTL, xAxis);
                        break;
                    case DrawingTools.TextBox:
                        var seriesTextBoxDrawingData = foundDrawingData as SeriesTextBoxDrawingData;
                        if (seriesTextBoxDrawingData == null)
                        {
                            break;
                        }
                        newSeries = new SeriesTextBoxSeries(state, dataGroup, seriesInfo.getSeriesId(), drawingName, daAttrs, label, seriesTextBoxDrawingData, xAxis);
                        //I know its sucky...
                        newSeries.SetChildrensParent();
                        break;
                }
            }
            // Create Price or Volume series
            else if (seriesInfo.getSeriesId() == "Price")
            {
                var tempName = seriesName;
                // When createData is set, the price data is built from the series behavior against
                // NoopAxis.Instance rather than the caller's xAxis, and marked transformable;
                // otherwise the supplied children are used.
                var tempDataGroup = createData ? CreateDataFromBehavior(state, tempName, seriesInfo.Behavior, Axis.NoopAxis.Instance, true) : dataGroup;

                // Three cases: with no manager, a new one is seeded from attributes, then state,
                // then OHLC; with a manager and a prototype document, its style is reset to the
                // state's style if that converts; otherwise the manager is used as given and the
                // draw style attribute stays in the dictionary for the final dispatch.
                if (drawStyleManager == null)
                {
                    drawStyleManager = new DrawStyleManager(new InitialDrawStyleStateAction(ExtractDrawStyleForPriceSeries(state, attributes)));
                }
                else if (creatingSeriesFromPrototypeDocument)
                {
                    IcsDrawStyle drawStyle;
                    if (TryExtractDrawStyleFromState(state, out drawStyle))
                    {
                        drawStyleManager.ChangeDrawStyleState(new InitialDrawStyleStateAction(drawStyle));
                    }
                }

                // Price series get their style from the manager and not from an IcsDrawStyle
                // value, unlike the volume and linear branches.
                newSeries = new ICS_PriceSeries(state, tempDataGroup, tempName, daAttrs, label, seriesInfo, drawStyleManager, endOfLineLabels);
                //I know its sucky...
                newSeries.SetChildrensParent();
            }
            else if (seriesInfo.getSeriesId() == "Volume")
            {
                var tempName = seriesName;
                var tempDataGroup = createData ? CreateDataFromBehavior(state, tempName, seriesInfo.Behavior, Axis.NoopAxis.Instance, true) : dataGroup;

                // for volume, we delete the draw style attribute always and always use line or bar based on how the series was created
                var drawStyle = ExtractDrawStyleFromAttributesOrFallbackToLine(attributes);

                // The draw style entry is removed from the dictionary whether or not it converted,
                // falling back to a line style, so the attribute dispatch never sees it for volume
                // series.
                newSeries = new ICS_VolumeSeries(state, tempDataGroup, tempName, daAttrs, label, createData, seriesInfo, drawStyle, endOfLineLabels);

                //I know its sucky...
                newSeries.SetChildrensParent();
            }
            else if (seriesInfo.getSeriesId() == "Uber Reference Line")
            {
                // This kind takes only state, name and attributes; children, label, createData and
                // the axis are not used, and no parent fix-up follows.
                newSeries = new ValuationLineSeries(state, seriesName, daAttrs);
            }
             //... Create normal series
            else
            {
                string currentSeriesName = seriesName;
                IDataGroup currentDataGroup = dataGroup;
                var currentSeriesInfo = seriesInfo;

                if (createData)
                {
                    SeriesBehavior singleSeriesBehaviorBeingCreated = currentSeriesInfo.Behavior;
                    // Unlike the price and volume branches, the generic series builds its data
                    // against the caller's xAxis.
                    currentDataGroup = CreateDataFromBehavior(state, currentSeriesName, singleSeriesBehaviorBeingCreated, xAxis, true);
                }

                // Same rule as volume: a convertible draw style attribute is used, otherwise a
                // plain line, and the key is dropped either way.
                var drawStyle = ExtractDrawStyleFromAttributesOrFallbackToLine(attributes);

                // If any data source reference declares a role under the unknown category's type,
                // the category is swapped for Unknown while the FDS draw style code is kept, so a
                // bar code from the attributes becomes IcsDrawStyle(Unknown, bar code).
                if (seriesInfo.Behavior.DataSourceReferences.Any(dataSourceRef => dataSourceRef.DrawStyleRoles.ContainsKey(UnknownDrawStyleCategory.Instance.Type)))
                {
                    drawStyle = new IcsDrawStyle(UnknownDrawStyleCategory.Instance, drawStyle.FdsChartDrawStyle);
                }
                newSeries = new ICS_LinearSeries(state, currentDataGroup, currentSeriesInfo, currentSeriesName, daAttrs,
                                                 label, drawStyle, xAxis, endOfLineLabels);
                //I know its sucky...
                newSeries.SetChildrensParent();
            }

            // Drawings are attached where their Series property equals the final name, a separate
            // test from the Name match above, so a drawing-based series can also collect drawings
            // anchored to it.
            if (drawings != null)
            {
                foreach (var drawingData in drawings)
                {
                    if (drawingData != null && drawingData.Series == seriesName)
                    {
                        newSeries.AddDrawingTool(drawingData);
                    }
                }
            }

            // Overwrites whatever frequency the constructor chose; CreateSLSeriesObject and
            // CopySeriesObject set it again afterwards.
            newSeries.Frequency = seriesInfo.getDefaultFrequency();
            // A series that has been built but cannot get a draw style is dropped: the method
            // returns false and the out value stays null.
            if (!newSeries.TryEnsureDrawStyleIsSet())
            {
                Log.Error("Could not ensure draw style for series: "+ seriesName);
                return false;
            }
            // Each remaining attribute is offered to the helper and its result is ignored; draw
            // style keys removed earlier are not among them.
            foreach (var testValue in attributes)
            {
                var key = testValue.Key;
                var value = testValue.Value;
                SeriesAttributeHelper.TryDispatchExplicitlyModeledAttribute(newSeries, key, value);
            }

            series = newSeries;
            // Runs last, after frequency, draw style and attributes are in place on the series.
            series.AddOrRemovePlotModeTransdformationIfNeeded();
            return true;
        }


        /// <summary>
        /// Throwing wrapper over TryCreateSeriesObject that never treats the call as coming from a
        /// prototype document; by default it asks for a unique name.
        /// </summary>
        public static ICS_Series CreateSeriesObject(ICS_State state, SeriesInfo seriesInfo, string seriesName,
                                                      IList<string> daAttrs, IList<ICS_Data> daChildren,
                                                      string label, bool createData, IList<SeriesDrawingData> drawings,
                                                      IXAxis xAxis,
                                                      EndOfLineLabelsType endOfLineLabels = EndOfLineLabelsType.None,
                                                      SeriesNameOption seriesNameOption = SeriesNameOption.EnsureUniqueName,
                                                      IDrawStyleManager drawStyleManager = null)
        {
            ICS_Series series;
            if (!TryCreateSeriesObject(state, seriesInfo, seriesName, daAttrs, daChildren, label, createData, drawings, xAxis, endOfLineLabels, seriesNameOption, drawStyleManager, false, out series))
            {
                // The message carries the requested name, not any generated one, and the exception
                // is built by the lambda from that message.
                Log.CreateExceptionAndThrow<InvalidOperationException>("Unable to create series: " + seriesName , msg => new InvalidOperationException(msg));
            }
            return series;
        }


        public static ICS_Series CreateSLSeriesObject(ICS_State state, string seriesName, string FqlCode,
                                                      FrequencySetting freq, bool needsTicker, string label,
                                                      bool supportsFiscal, IXAxis xAxis,
                                                      EndOfLineLabelsType endOfLineLabels = EndOfLineLabelsType.None)
        {
            // Builds a date-value definition from the series library with the given FQL, float
            // values against a date axis, and a fixed "ICS Series" name.
            var seriesInfo =
                new SeriesInfo(state.ServiceProvider.GetServiceOrThrow<ISeriesLibrary>().CreateDateValueSeries(
                    "ICS Series", label, FqlCode, String.Empty,
                    needsTicker,
                    supportsFiscal,
                    DataType.Float, DataType.Date, null));

            // Creation runs with empty attributes, no children and createData true, so the data
            // comes from the new definition's behavior; the cast throws InvalidCastException if
            // anything other than an ICS_LinearSeries comes back.
            var series = (ICS_LinearSeries) CreateSeriesObject(state, seriesInfo, seriesName, new List<string>(),
                                                               new List<ICS_Data>(),
                                                               label, true, null, xAxis, endOfLineLabels);

            // Automatic maps to the definition's default, which is the value TryCreateSeriesObject
            // already set; any other setting is applied as given.
            if (freq == FrequencySetting.Automatic)
            {
                series.Frequency = seriesInfo.getDefaultFrequency();
            }
            else
            {
                series.Frequency = freq;
            }

            // Run again after the frequency change, before the menu event is raised.
            series.SetChildrensParent();

            // Make sure menu service is updated...
            state.GetIcsChart().RaiseChartEvent(new SeriesMenuChangedArgs(series.Name, series.GetMenuInfo()));
            // The event carries the name the series actually got, which may differ from seriesName
            // after uniquing.
            return series;
        }

        public static ICS_CompSeries CreateCompSeriesObject(ICS_State state, string name, string compTicker, SeriesInfo seriesInfo,
                                                                  FrequencySetting freq, ICS_Series primarySeries, CompInfo compInfo, 
                                                                  EndOfLineLabelsType endOfLineLabels = EndOfLineLabelsType.None,
                                                                  SeriesNameOption seriesNameOption = SeriesNameOption.EnsureUniqueName)
        {
            // Naming follows the same SeriesNameOption rules as TryCreateSeriesObject, so the
            // children data below are built with the final name.
            bool alwaysMakeNewUniqueSeriesName = seriesNameOption == SeriesNameOption.AlwaysGenerateName;
            
            if (seriesNameOption == SeriesNameOption.EnsureUniqueName || alwaysMakeNewUniqueSeriesName)
            {
                name = SeriesNameGenerator.GenerateUniqueFdsChartSeriesName(state, state.GetIcsChart(), name, alwaysMakeNewUniqueSeriesName);
            }

            // The comp series' data is derived from the primary series for the comp ticker, not
            // from a behavior of its own.
            var dataGroup = new DataGroup(ICS_CompSeries.GetCompChildrenDatasFromPrimary(state,
                                                                               compTicker,
                                                                               seriesInfo,
                                                                               name, primarySeries));

            // The comp series starts with the primary series' current draw style.
            var tempSeries = new ICS_CompSeries(state, dataGroup, compTicker, seriesInfo, name,
                                                freq, primarySeries, true, compInfo, primarySeries.ActiveDrawStyle, endOfLineLabels);

            // Applied before the frequency adjustments below, unlike TryCreateSeriesObject, where
            // it runs last.
            tempSeries.AddOrRemovePlotModeTransdformationIfNeeded();

            //if freq is default, inherit freq
            if (compInfo.HasDefaultSettings)
            {
                // With default comp settings the frequency follows the primary; otherwise a
                // non-blank compInfo frequency wins; if both fail, the frequency passed to the
                // constructor stays.
                tempSeries.UpdateIndividualFrequencyFromParent(primarySeries.Frequency);
            }
            // otherwise, if freq is valid, use as-is
            else if (!FrequencySetting.IsNullOrBlank(compInfo.Frequency))
            {
                tempSeries.Frequency = compInfo.Frequency;
            }

            tempSeries.SetChildrensParent();


            // Make sure menu service is updated...
            state.GetIcsChart().RaiseChartEvent(new SeriesMenuChangedArgs(tempSeries.Name, tempSeries.GetMenuInfo()));

            // Called after the menu event, and its outcome is not checked here the way
            // TryCreateSeriesObject checks the Try variant.
            tempSeries.EnsureDrawStyleIsSet();
            return tempSeries;
        }

        /// <summary>
        /// Builds a fresh series for destinationSeriesInfo under the source's name, drawings and x
        /// axis, then copies the source's settings onto it step by step.
        /// </summary>
        public static ICS_Series CopySeriesObject(ICS_State state, ICS_Series sourceSeries, SeriesInfo destinationSeriesInfo, IList<string> destinationSeriesAttrs)
        {
            if (sourceSeries == null)
            {
                // Only the source is checked; destinationSeriesInfo is dereferenced below without
                // a check.
                throw new ArgumentNullException("sourceSeries");
            }

            //merge source series attributes with destinationSeries info attributes...
            var mergedAttributes = Attributes.GetAttrsAsDictionary(destinationSeriesAttrs);

            // Arguments from the destination definition override caller attributes with the same
            // key: "A=1" in destinationSeriesAttrs and "A=2" in the definition give "A=2".
            var destinationSeriesInfoAttributes = Attributes.GetAttrsAsDictionary(destinationSeriesInfo.getArgs());
            foreach (KeyValuePair<string, string> kvp in destinationSeriesInfoAttributes)
            {
                mergedAttributes[kvp.Key] = kvp.Value;
            }
            // The merged dictionary goes back to list form because CreateSeriesObject takes a
            // list.
            destinationSeriesAttrs = Attributes.GetAttrsAsList(mergedAttributes);

            //create a series object
            var newSeries = CreateSeriesObject(state, destinationSeriesInfo, sourceSeries.Name, destinationSeriesAttrs,
                                               null, string.Empty, true, sourceSeries.GetDrawingTools().ToList(),
                                               sourceSeries.XAxis);

            // Copied after construction, so these values overwrite any attribute the new series
            // got from the merged list.
            sourceSeries.ObjectAttributes.CopyAttributesTo(newSeries.ObjectAttributes);
            
            var label = newSeries.Label;
            // With stats display off, the FDS_STATS tag is appended to the label format.
            if (state.GetIcsChart().StatsDisplayMode == StatsDisplayType.None)
            {
                newSeries.LabelFormatString = label + Util.MakeTag("FDS_STATS");
            }

            // Set ticker to some ticker - check primary ids
            if (newSeries.NeedsTicker)
            {
                // Tickers come from the source when it has one, otherwise from the first active
                // primary identifier, and fall back to an empty string when there is none.
                if (sourceSeries.NeedsTicker)
                {
                    newSeries.SetTicker(sourceSeries.Ticker);
                }
                else
                {
                    var firstId = state.GetIcsChart().IDManager.PrimaryIdentifiersState.ActiveIdentifiers.FirstOrDefault();
                    newSeries.SetTicker(firstId ?? String.Empty);
                }
            }

            // Set Absolute, Relative or Index... (only if not defaults)
            switch (sourceSeries.GetMode())
            {
                // The source mode is replayed through the same calls a user change would make;
                // DataMode.None leaves the new series as created.
                case DataMode.ABS_MODE:
                    newSeries.Absolute(false);
                    break;

                case DataMode.IND_MODE:
                    newSeries.Index(string.Empty, false);
                    break;

                case DataMode.REL_MODE:
                    newSeries.Relative(String.Empty, false, false);
                    break;

                case DataMode.HID_MODE:
                    // Hide is only called when the series is not already hidden, so the hidden
                    // property is set through its normal path.
                    if (!newSeries.GetHide())
                    {
                        newSeries.Hide(); //need to call hide so that the hidden property gets set correctly
                    }
                    break;
                case DataMode.None:
                    break;
            }

            newSeries.ColorThreshold = sourceSeries.ColorThreshold;
            newSeries.ColorSetting = sourceSeries.ColorSetting;
            // Overrides the default frequency set during creation.
            newSeries.Frequency = sourceSeries.Frequency;


            //get default series draw style which is 478 or whatever is sorted first in "drawstyles" in fdl item info
            var defaultDrawStyle = newSeries is ICS_PriceSeries
                                               ? state.Wrapper.DefaultDrawstyle
                                               : newSeries.GetDefaultSeriesInfo().getDefaultDrawStyle();

            //if source series drawstyle is in drawStyle list of destSeriesInfo, change dest series drawstyle

            HashSet<long> destinationDrawStyles = new HashSet<long>(newSeries.GetDefaultSeriesInfo().getDrawStyles());

            // The source draw style is kept only if its FDS code is among the destination's
            // allowed draw styles; otherwise the default is converted, and if that conversion
            // fails the style set at creation stays.
            var sourceDrawStyle = sourceSeries.ActiveDrawStyle;
            if (!destinationDrawStyles.Contains((long)sourceDrawStyle.FdsChartDrawStyle))
            {
                IcsDrawStyle newDrawStyle;
                if (IcsDrawStyleInterops.TryConvertFromFdsChartDrawStyleToIcsDrawStyle(defaultDrawStyle, out newDrawStyle))
                {
                    newSeries.ChangeDrawStyle(newDrawStyle);
                }
            }
            else
            {
                newSeries.ChangeDrawStyle(sourceDrawStyle);
            }

            // Currency and the start and end dates are taken from the source.
            newSeries.SetCurrency(sourceSeries.CurrencyResolver.GetCurrencyInfo());
            newSeries.SetStartDate(sourceSeries.StartDate.Date);
            newSeries.SetEndDate(sourceSeries.EndDate.Date);

            // Set Left or Right (use Chart API for this since we don't want any side effects...)
            // This only works properly for lwz - is dual-axis's still need the intended side behavior...
            newSeries.ChangeAxisSelectionType(sourceSeries.GetAxisSelectionType());
            // Selection type is set first, then the axis number, and only then is the chart axis
            // updated, so the update sees both values.
            newSeries.AxisNum = sourceSeries.AxisNum;
            newSeries.UpdateChartAxis();

            newSeries.SetSeriesAutoColorIndex(sourceSeries.GetSeriesAutoColorIndex());

            // The comps are deep-cloned against the new series so the two series do not share one
            // comps manager.
            newSeries.CompsManager = CompSeriesManager.DeepClone(state, newSeries, sourceSeries.CompsManager);

            // The chart type behavior is assigned from the source as the last step.
            newSeries.ChartTypeBehavior = sourceSeries.ChartTypeBehavior;

            return newSeries;
        }

        /// <summary>
        /// The drawing data gets a unique name injected before the switch; null is returned for
        /// unlisted tools, for data of the wrong subtype, or when a validated series fails its
        /// check.
        /// </summary>
        public static DrawingSeries CreateDrawingSeries(ICS_State state, BaseDrawingData drawingData)
        {
            DrawingSeries series = null;
            SeriesNameGenerator.GenerateAndInjectUniqueDrawingToolFdsChartSeriesName(state, state.GetIcsChart(), drawingData, false);
            switch (drawingData.ToolType)
            {
                case DrawingTools.Trendlines:
                    {
                        // Validated variant: the series is discarded when IsValid() is not true.
                        var maker = new ValidatableDrawingSeriesHelperFactory<TrendlineSeries, TrendlineData>((s, d) => new TrendlineSeries(s, d));
                        series = maker.CreateDrawingSeries(state, drawingData as TrendlineData);
                        break;
                    }
                case DrawingTools.VerticalReferenceLine:
                case DrawingTools.HorizontalReferenceLine:
                    {
                        // Vertical and horizontal reference lines share one series type and one
                        // data type.
                        var maker = new DrawingSeriesHelperFactory<ReferenceLineSeries, SinglePointTickerBasedDrawingData>((s, d) => new ReferenceLineSeries(s, d));
                        series = maker.CreateDrawingSeries(state, drawingData as SinglePointTickerBasedDrawingData);
                        break;
                    }
                case DrawingTools.FibonacciRetracements:
                    {
                        var maker = new ValidatableDrawingSeriesHelperFactory<FibonacciRetracementsSeries, FibonacciRetracementsData>((s, d) => new FibonacciRetracementsSeries(s, d));
                        series = maker.CreateDrawingSeries(state, drawingData as FibonacciRetracementsData);
                        break;
                    }
                case DrawingTools.FibonacciArc:
                    {
                        var maker = new ValidatableDrawingSeriesHelperFactory<FibonacciArcSeries, FibonacciArcData>((s, d) => new FibonacciArcSeries(s, d));
                        series = maker.CreateDrawingSeries(state, drawingData as FibonacciArcData);
                        break;
                    }
                case DrawingTools.FibonacciTime:
                    {
                        var maker = new ValidatableDrawingSeriesHelperFactory<FibonacciTimeSeries, FibonacciTimeData>((s, d) => new FibonacciTimeSeries(s, d));                       
                        series = maker.CreateDrawingSeries(state, drawingData as FibonacciTimeData);
                        break;
                    }
                case DrawingTools.FibonacciFan:
                    {
                        var maker = new ValidatableDrawingSeriesHelperFactory<FibonacciFanSeries, FibonacciFanData>((s, d) => new FibonacciFanSeries(s, d));
                        series = maker.CreateDrawingSeries(state, drawingData as FibonacciFanData);
                        break;
                    }
                case DrawingTools.GannFan:
                    {
                        var maker = new ValidatableDrawingSeriesHelperFactory<GannFanSeries, GannFanData>((s, d) => new GannFanSeries(s, d));
                        series = maker.CreateDrawingSeries(state, drawingData as GannFanData);
                        break;
                    }
                case DrawingTools.PriceChangeTool:
                    {
                        var maker = new ValidatableDrawingSeriesHelperFactory<PriceChangeToolSeries, PriceChangeToolData>((s, d) => new PriceChangeToolSeries(s, d));
                        series = maker.CreateDrawingSeries(state, drawingData as PriceChangeToolData);
                        break;
                    }
                case DrawingTools.TextBox:
                    {
                        // Text boxes, circles, arrows and rectangles use the plain helper, so they
                        // are built without a validity check.
                        var maker = new DrawingSeriesHelperFactory<TextBoxSeries, TextBoxData>((s, d) => new TextBoxSeries(s, d));
                        series = maker.CreateDrawingSeries(state, drawingData as TextBoxData);
                        break;
                    }
                case DrawingTools.Circle:
                    {
                        var maker = new DrawingSeriesHelperFactory<CircleSeries, CircleData>((s, d) => new CircleSeries(s, d));
                        series = maker.CreateDrawingSeries(state, drawingData as CircleData);
                        break;
                    }
                case DrawingTools.Arrow:
                    {
                        var maker = new DrawingSeriesHelperFactory<ArrowSeries, ArrowData>((s, d) => new ArrowSeries(s, d));
                        series = maker.CreateDrawingSeries(state, drawingData as ArrowData);
                        break;
                    }
                case DrawingTools.Rectangle:
                    {
                        var maker = new DrawingSeriesHelperFactory<RectangleSeries, RectangleData>((s, d) => new RectangleSeries(s, d));
                        series = maker.CreateDrawingSeries(state, drawingData as RectangleData);
                        break;
                    }
            }

            // The menu event is only raised when a series was actually built.
            if (series != null)
            {
                // Make sure menu service is updated...
                state.GetIcsChart().RaiseChartEvent(new SeriesMenuChangedArgs(series.Name, series.GetMenuInfo()));
            }

            return series;
        }

        /// <summary>
        /// Wraps a constructor lambda so a failed as-cast (null data) or an invalid series both
        /// come back as null.
        /// </summary>
        private class ValidatableDrawingSeriesHelperFactory<TSeries, TData>
            where TSeries : DrawingSeries, IValidatable
            where TData : BaseDrawingData
        {
            private Func<ICS_State, TData, TSeries> _maker;
            public ValidatableDrawingSeriesHelperFactory(Func<ICS_State, TData, TSeries> maker)
            {
                _maker = maker;
            }

            public TSeries CreateDrawingSeries(ICS_State state, TData data)
            {
                if (data == null)
                {
                    return default(TSeries);
                }
                var series = _maker(state, data);
                // Comparing with true keeps the series only on a definite pass.
                return series.IsValid() == true ? series : default(TSeries);
            }
        }

        /// <summary>
        /// Same as the validated helper, but any non-null data always produces a series.
        /// </summary>
        private class DrawingSeriesHelperFactory<TSeries, TData>
            where TSeries : DrawingSeries
            where TData : BaseDrawingData
        {
            private Func<ICS_State, TData, TSeries> _maker;
            public DrawingSeriesHelperFactory(Func<ICS_State, TData, TSeries> maker)
            {
                _maker = maker;
            }

            public TSeries CreateDrawingSeries(ICS_State state, TData data)
            {
                return data == null
                           ? default (TSeries)
                           : _maker(state, data);
            }
        }
        

        /// <summary>
        /// Builds a drawing series attached to an existing parent series; the name is injected
        /// first without forcing a new one, and null comes back for unlisted tools or data of the
        /// wrong subtype.
        /// </summary>
        public static DrawingSeries CreateSeriesDrawingSeries(ICS_State state, SeriesDrawingData seriesDrawingData, ICS_Series parentSeries)
        {
            SeriesNameGenerator.GenerateAndInjectUniqueDrawingToolFdsChartSeriesName(state, state.GetIcsChart(), seriesDrawingData, false);
            DrawingSeries series = null;
            switch (seriesDrawingData.ToolType)
            {
                case DrawingTools.StandardDeviation:
                    series = new StandardDeviationSeries(state, seriesDrawingData, parentSeries);
                    break;
                case DrawingTools.Average:
                    series = new AverageSeries(state, seriesDrawingData, parentSeries);
                    break;
                case DrawingTools.Median:
                    series = new MedianSeries(state, seriesDrawingData, parentSeries);
                    break;
                case DrawingTools.RegressionLine:
                    series = new RegressionSeries(state, seriesDrawingData, parentSeries);                  
                    break;
                case DrawingTools.QuadrantLines:
                    var movableSeriesDrawingDataQL = seriesDrawingData as MovableSeriesDrawingData;
                    if (movableSeriesDrawingDataQL != null)
                    {
                        series = new QuadrantLinesSeries(state, movableSeriesDrawingDataQL, parentSeries);
                    }
                    break;
                case DrawingTools.TironeLevels:
                    var movableSeriesDrawingDataTL = seriesDrawingData as MovableSeriesDrawingData;
                    if (movableSeriesDrawingDataTL != null)
                    {
                        series = new TironeLevelsSeries(state, movableSeriesDrawingDataTL, parentSeries);
                    }
                    break;
                case DrawingTools.TextBox:
                    // Text boxes get a second naming pass that forces a fresh name when the
                    // current name is not recognised as a drawing name.
                    SeriesNameGenerator.GenerateAndInjectUniqueDrawingToolFdsChartSeriesName(state, state.GetIcsChart(), seriesDrawingData, !DrawingToolsSeriesNamer.IsDrawingName(seriesDrawingData.Name));

                    var textBoxSeriesDrawingData = seriesDrawingData as SeriesTextBoxDrawingData;
                    if (textBoxSeriesDrawingData != null)
                    {
                        series = new SeriesTextBoxSeries(state, textBoxSeriesDrawingData, parentSeries);
                    }
                    break;
            }

            if (series != null)
            {
                // Make sure menu service is updated...
                state.GetIcsChart().RaiseChartEvent(new SeriesMenuChangedArgs(series.Name, series.GetMenuInfo()));
            }

            return series;
        }

        /// <summary>
        /// An empty name is replaced by pulling names from the state until one is found that no
        /// plot on the chart already uses.
        /// </summary>
        public static ICS_Plot CreatePlotObject(ICS_State state, string type, string plotName, IList<string> daAttrs, IEnumerable<ICS_Series> seriesChildren,
                                                string label, IXAxis xAxis)
        {
            ICS_Plot plot;
            if (String.IsNullOrEmpty(plotName))
            {
                plotName = state.GetNextPlotName();

                while (state.GetIcsChart().TryGetPlot(plotName, out plot))
                {
                    plotName = state.GetNextPlotName();
                }
            }

            // The fixed entries below overwrite any caller value for the same keys; they are
            // applied after construction, on top of the attributes the constructor received.
            var attributeDictionary = Attributes.GetAttrsAsDictionary(daAttrs);

            attributeDictionary["UseIntradayScale"] = "True";
            attributeDictionary["AxisResetOnDataChange"] = "True";
            attributeDictionary["XZoomGroup"] = "1";
            attributeDictionary["XZoomSliderStickyMode"] = "2";
            attributeDictionary["ResizeAllAxesOnZoom"] = "True";
            attributeDictionary["XZoomEnabled"] = "True";
            attributeDictionary[FdsChartConstants.InteractivityModeAttributeName] = "9";

            switch (type)
            {
                case "Price Plot":
                    plot = new ICS_PricePlot(state, plotName, daAttrs, seriesChildren, label, xAxis);
                    break;
                case "Volume Plot":
                    plot = new ICS_VolumePlot(state, plotName, daAttrs, seriesChildren, label, xAxis);
                    break;
                case "Yield Curve Spread Plot":
                    // A spread plot is only allowed on a yield curve chart; it is built as a plain
                    // plot and registered with a new overlord on that chart.
                    var icsAsYieldCurveSpreadChart = state.GetIcsChart() as YieldCurveChart;
                    if (icsAsYieldCurveSpreadChart == null)
                    {
                        throw new InvalidOperationException("Tried to create a yield curve spread plot on a non-yield curve chart");
                    }
                    plot = new ICS_Plot(state, plotName, daAttrs, seriesChildren, label, xAxis);
                    icsAsYieldCurveSpreadChart.SpreadPlotOverlords.Add(new YieldCurveSpreadPlotOverlord(plot, icsAsYieldCurveSpreadChart, state.ServiceProvider));
                    break;
                case "Zoom Plot":
                    // Zoom plots take no series children and override the interactivity mode value
                    // set above.
                    plot = new ZoomPlot(state, plotName, daAttrs, label, xAxis);
                    attributeDictionary[FdsChartConstants.InteractivityModeAttributeName] = "0";
                    break;
                default:
                    plot = new ICS_Plot(state, plotName, daAttrs, seriesChildren, label, xAxis);
                    break;
            }

            foreach (var attr in attributeDictionary)
            {
                var attrN = attr.Key;
                var attrV = attr.Value;
                // ICS-specific attributes are stored as user attributes, all others as build
                // attributes.
                if (Attributes.IsIcsAttr(attrN))
                {
                    plot.ObjectAttributes.ChangeUserAttribute(attrN, attrV);
                }
                else
                {
                    plot.ObjectAttributes.ChangeBuildAttribute(attrN, attrV);
                }
            }

            // I know its sucky...
            plot.SetChildrensParent();
            // Parent references are set only after all attributes are applied.
            return plot;
        }

        /// <summary>
        /// Public entry point: the chart gets an empty name and label and a null attribute list.
        /// </summary>
        public static ICS_Chart CreateChartObject(ICS_State state, DocumentInfo docInfo, ChartType type, PluginDispatcher dispatcher)
        {
            return CreateChartObject(state, docInfo, type, string.Empty, null, string.Empty, dispatcher);
        }

        /// <summary>
        /// Thin pass-through to the annotation constructor.
        /// </summary>
        public static ICS_Annotation CreateAnnotationObject(ICS_State state, string parentName,string parentPlotName,  SelectedAnnotation annot)
        {
            return new ICS_Annotation(state, parentName, parentPlotName, annot);
        }
        

        /// <summary>
        /// Removes the draw style key even when it is present but fails to convert, so an unusable
        /// value never reaches the attribute dispatch.
        /// </summary>
        private static IcsDrawStyle ExtractDrawStyleFromAttributesOrFallbackToLine(IDictionary<string, string> attributes)
        {
            IcsDrawStyle drawStyle;
            if (TryExtractDrawStyleFromAttributes(attributes, out drawStyle))
            {
                return drawStyle;
            }

            attributes.Remove(FdsChartConstants.DrawStyle);
            return new IcsDrawStyle(LineDrawStyleCategory.Instance, DrawStyle.FC_DRAW_LINE);
        }

        private static bool TryExtractDrawStyleFromAttributes(IDictionary<string, string> attributes, out IcsDrawStyle icsDrawStyle)
        {
            Contract.Requires(attributes != null);

            string drawStyleString;
            // The key is removed only when it converts; an unconvertible value stays in the
            // dictionary for the caller to deal with.
            if (attributes.TryGetValue(FdsChartConstants.DrawStyle, out drawStyleString) &&
                IcsDrawStyleInterops.TryConvertFromFdsChartDrawStyleToIcsDrawStyle(drawStyleString, out icsDrawStyle))
            {
                attributes.Remove(FdsChartConstants.DrawStyle);
                return true;
            }

            icsDrawStyle = null;
            return false;
        }

        private static bool TryExtractDrawStyleFromState(ICS_State state, out IcsDrawStyle icsDrawStyle)
        {
            // The draw style is read through a wrapper over the state's implementation.
            var wrapper = new ControllerStateWrapper(state.StateImpl, state.ServiceProvider.GetServiceOrThrow<IStaticResourceManager>());
            return IcsDrawStyleInterops.TryConvertFromFdsChartDrawStyleToIcsDrawStyle(wrapper.DrawStyle, out icsDrawStyle);
        }

        /// <summary>
        /// Priority is attributes, then state, then an OHLC default; the key is removed at the end
        /// whatever the source.
        /// </summary>
        private static IcsDrawStyle ExtractDrawStyleForPriceSeries(ICS_State state, IDictionary<string, string> attributes)
        {
            IcsDrawStyle icsDrawStyle = null;

            IcsDrawStyle tmpIcsDrawStyle;
            if (TryExtractDrawStyleFromState(state, out tmpIcsDrawStyle))
            {
                icsDrawStyle = tmpIcsDrawStyle;
            }

            IcsDrawStyle drawStyleFromAttributes;
            if (TryExtractDrawStyleFromAttributes(attributes, out drawStyleFromAttributes))
            {
                icsDrawStyle = drawStyleFromAttributes;
            }

            if (icsDrawStyle==null)
            {
                icsDrawStyle = new IcsDrawStyle(OpenHighLowCloseDrawStyleCategory.Instance, DrawStyle.FC_DRAW_OHLC);
            }

            attributes.Remove(FdsChartConstants.DrawStyle);
            return icsDrawStyle;
        }

        /// <summary>
        /// Makes one data object per data source reference and collects them into a DataGroup.
        /// </summary>
        internal static IDataGroup CreateDataFromBehavior(ICS_State state,
                                                          string seriesLevelParentName,
                                                          SeriesBehavior behavior, IXAxis xAxis, bool isTransformable)
        {
            var dataObjects = new HashSet<ICS_Data>();

            foreach (var dataSourceReference in behavior.DataSourceReferences)
            {
                // A reference stays transformable only when the caller allows it and none of its
                // draw style roles is a color or label role; the roles are read from the reference
                // found again by data item id.
                bool dataIsTransformable =
                    !behavior.GetDataSourceReferenceFromId(dataSourceReference.DataSource.Definition.DataItemId)
                             .DrawStyleRoles.Values.Any(
                                 item => DrawStyleCategoryHelper.IsColorRole(item) || DrawStyleCategoryHelper.IsLabelRole(item)) &&
                    isTransformable;

                dataObjects.Add(CreateDataObject(state,
                                                 dataSourceReference.DataSource,
                                                 seriesLevelParentName, xAxis, dataIsTransformable));
            }

            return new DataGroup(dataObjects);
        }

        /// <summary>
        /// Makes sure series property labels are loaded, builds the chart for its type, then
        /// applies attributes.
        /// </summary>
        private static ICS_Chart CreateChartObject(ICS_State state,
                                                   DocumentInfo docInfo,
                                                   ChartType type,
                                                   string chartObjName,
                                                   IList<string> daAttrs,
                                                   string label, PluginDispatcher dispatcher)
        {
            // This should have happened already by the IdService, but we will double check anyway!
            SeriesFdsChartPropertyCategory seriesProps = state.GetPropertyLibrary().SeriesProperties;
            if (!seriesProps.SeriesPropertyInfoLoaded)
            {
                var labelService = state.ServiceProvider.GetServiceOrThrow<ILabelService>();
                // Result blocks the calling thread until the labels arrive, and a failed fetch
                // surfaces as an AggregateException.
                seriesProps.LoadProperty(labelService.FetchSeriesLabelsAsync().Result);
            }

            ICS_Chart chart = null;

            // Price, historical and economic analysis share the price chart class; any other type
            // throws NotImplementedException.
            switch (type)
            {
                case ChartType.PRICE:
                case ChartType.HISTORICAL:
                case ChartType.ECONOMIC_ANALYSIS:
                    chart = new ICS_PriceChart(state, docInfo, daAttrs, label, dispatcher);
                    break;

                case ChartType.SPREAD:
                    chart = new ICS_SpreadChart(state, docInfo, daAttrs, label, dispatcher);
                    break;

                case ChartType.YIELD_CURVE:
                    chart = new YieldCurveChart(state, docInfo, daAttrs, label, dispatcher);
                    break;

                default:
                    throw new NotImplementedException(String.Format("Chart Type '{0}' not supported.",
                        type.GetDescription()));
            }

            var attributeDictionary = Attributes.GetAttrsAsDictionary(daAttrs);
            // A fixed display locale id overrides any caller value for this key.
            attributeDictionary["DisplayLCID"] = "1033";

            foreach (var attr in attributeDictionary)
            {
                var attrN = attr.Key;
                var attrV = attr.Value;
                if (Attributes.IsIcsAttr(attrN))
                {
                    chart.ObjectAttributes.ChangeUserAttribute(attrN, attrV);
                }
                else
                {
                    chart.ObjectAttributes.ChangeBuildAttribute(attrN, attrV);
                }
            }

            // Plot parent references are fixed up once all chart attributes are set.
            chart.EnsurePlotsParentReferenceIsSet();

            return chart;
        }
    }
}
