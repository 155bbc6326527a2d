/*
 * Holds the string names and small integer positions that the chart model uses to address chart
 * attributes, actions, parameters, tooltip fields, object operations, and series, axis and chart
 * settings, so callers share one spelling of each. None of it has state or behavior. Each member
 * is a const string, a static readonly string, or a get-only property that returns a fixed int.
 * Const values are copied into any assembly compiled against them. The static readonly fields and
 * properties are read from this class at run time, so changing a const value needs its dependents
 * rebuilt.
 */
using System;
using System.Diagnostics.Contracts;
using BelreVo.Interop.WelleDorUnicode;


namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// Static constant global variables relating the Fds Chart.
    /// </summary>
    public static class FdsChartConstants
    {        
        #region attibute indices and types

        /// <summary>
        /// Marker string kept apart from ordinary attribute values. Being const, its text is
        /// inlined into callers at compile time.
        /// </summary>
        public const string AttributeIsDefaultedSentinel = "ICS_ATTRIBUTE_DEFAULTED";

        public const string VisibleAttributeName = "Visible";

        public const string DisplayLCIDAttributeName = "DisplayLCID";

        public const string MenuXmlAttributeName = "MenuXML";

        /// <summary>
        /// Length of a series children array. With 10 slots the valid positions run from 0 to 9,
        /// and all four named indices below (0, 1, 2 and 4) fall inside that range.
        /// </summary>
        public static int SizeOfSeriesChildrenArray { get { return 10; } }

        public static int IndexOfSeriesLabelChild { get { return 0; } }

        public static int IndexOfSeriesXDimension { get { return 1; } }

        public static int IndexOfSeriesYDimension { get { return 2; } }

        /// <summary>
        /// Slot 3 is skipped: the label, X and Y children sit at 0 to 2 and the color child at 4,
        /// which leaves 3 and 5 through 9 unnamed here.
        /// </summary>
        public static int IndexOfSeriesColorChild { get { return 4; } }

        /// <summary>
        /// Only the string value is matched, not the field name, so the plural CrosshairsEnabled is
        /// the text that counts.
        /// </summary>
        public const string CrosshairEnabledAttributeName = "CrosshairsEnabled";

        public const string RegressionZeroOrderIsHarmonicMean = "RegressionZeroOrderIsHarmonicMean";

        public const string RegressionLabel0Level = "RegressionLabel0Level";

        public const string SeriesLabel1Text = "SeriesLabel1Text";

        public const string RegressionStdDevFromTrend = "RegressionStdDevFromTrend";

        public const string SeriesLabel1HPosition = "SeriesLabel1HPosition";

        #endregion 

        #region FDSChart attributes

        /// <summary>
        /// Boolean values spelled as text with a capital first letter, the form used in name=value
        /// attribute strings such as ExtendLine=True.
        /// </summary>
        public static readonly string False = "False";

        public static readonly string True = "True";

        #endregion

        #region FDSChart Actions

        /// <summary>
        /// Action names in which the value can differ from the field name: GetXmlString holds
        /// GetXMLString and WeekType holds XWeekType.
        /// </summary>
        public static readonly string GetXmlString = "GetXMLString";

        public static readonly string Frequency = "Frequency";

        public static readonly string TreatAsIndex = "TreatAsIndex";    

        public static readonly string XBin = "XBin";

        public static readonly string AxisResetOnDataChange = "AxisResetOnDataChange";

        public static readonly string InTips = "InTips";

        public static readonly string DrawStyle = "DrawStyle";

        public static readonly string HorizontalZoom = "HorizontalZoom";

        public static readonly string Label = "Label";

        public static readonly string WeekType = "XWeekType";

        #endregion

        #region FDSChart Parameters

        //Paramters
        public static readonly string Cursor = "Cursor";

        public static readonly string Children = "Children";

        /// <summary>
        /// The value is GlobalChildList, a parameter name distinct from the plain Children
        /// parameter above.
        /// </summary>
        public static readonly string GlobalChildren = "GlobalChildList";

        public static readonly string Attributes = "Attributes";

        public static readonly string ResetAttrDefault = "ResetAttrDefault";

        public static readonly string ColorIsIndex = "ColorIsIndex";

        public static readonly string HighLowLabel = "HighLowLabel";

        public static readonly string SeriesValuePlacement = "SeriesValuePlacement";

        public static readonly string SeriesNumber = "SeriesNumber";
        #endregion

        #region TooltipAttributes

        public static readonly string SeriesColor = "SeriesColor";

        public static readonly string Format = "Format";

        public static readonly string TooltipText = "TooltipText";

        #endregion

        #region FDSChartReturns

        //Returns
        public static readonly string YAxisPosition = "YAxisPosition";

        #endregion

        #region Empty Plot Message

        public static readonly string EmptyPlotMessage = "EmptyMessage";

        public static readonly string ForceEmptyPlotMessageAttributeName = "ForceEmptyMessage";
        #endregion

        #region Object

        public static readonly string IsObject = "IsObject";

        public static readonly string Parents = "Parents";

        public static readonly string GetXmlSnippetObjectAction = "GetXMLSnippit";

        /// <summary>
        /// Namespace URI for chart XML. XML namespaces compare as exact strings, so any change in
        /// case or trailing characters makes it a different namespace.
        /// </summary>
        public static readonly string XmlNamespace = "http://xml.belrevo.com/chart";

        public static readonly string ParentByType = "ParentsOfClass";

        public static readonly string ChildrenByType = "ChildrenOfClass";

        public static readonly string ObjectType = "Type";

        public static readonly string DataType = "DataType";

        public static readonly string Value = "Value";

        public static readonly string Size = "Size";

        /// <summary>
        /// Five separate object edit action names follow: Replace, ReplaceLast, ReplacePointGrow,
        /// Append and AppendLast.
        /// </summary>
        public static readonly string ReplaceObjectAction = "Replace";

        public static readonly string ReplaceLastObjectAction = "ReplaceLast";

        public static readonly string ReplacePointGrowObjectAction = "ReplacePointGrow";

        public static readonly string AppendObjectAction = "Append";

        public static readonly string AppendLastObjectAction = "AppendLast";

        #endregion

        #region Series

        public static readonly string SeriesQuickLabelAttributeName = "SeriesQuickLabel";

        public static readonly string SeriesConditionalColorAutoUpdateAttributeName =
            "SeriesConditionalColorAutoUpdate";

        public static readonly string InteractionHandleFgColor = "InteractionHandleFGColor";

        public static readonly string SeriesLabel1FontColor = "SeriesLabel1FontColor";

        public static readonly string SeriesLabel2FontColor = "SeriesLabel2FontColor";

        public static readonly string BaseLineFgColor = "BaseLineFGColor";

        public static readonly string SeriesFgColor = "SeriesFGColor";

        public static readonly string SeriesOutlineColor = "SeriesOutlineColor";

        public static readonly string SeriesConditionalColorAttributeName =  "SeriesConditionalColorProperty";

        public static readonly string IsDataFdsChartGeneratedAtttributeName = "IsGenerated";

        public static readonly string CycleColorIndexAttributeName = "CycleColorIndex";

        #endregion

        #region Axis

        /// <summary>
        /// Single-letter axis prefixes. A prefixed name has the form seen in WeekType's value: X
        /// followed by the base name.
        /// </summary>
        public static readonly string XAxisAttrbutePrefix = "X";

        public static readonly string YAxisAttrbutePrefix = "Y";

        #endregion

        #region Chart
        public static readonly string AlternatingBackground = "AlternatingBackground";

        public static readonly string ZoomSliderStickyMode = "ZoomSliderStickyMode";

        public static readonly string IntradayScaleMajorUnitBGStyle = "IntradayScaleMajorUnitBGStyle";

        public static readonly string AlternatingBackgroundFactor = "AlternatingBackgroundFactor";

        public static readonly string IntradayScaleMajorUnitBGColor = "IntradayScaleMajorUnitBGColor";

        public static readonly string ThreshMin = "ThreshMin";

        public static readonly string ThreshMax = "ThreshMax";

        public static readonly string ZoomMouseScroll = "ZoomMouseScroll";

        public static readonly string InteractivityModeAttributeName = "InteractivityMode";
        #endregion
    }
}
