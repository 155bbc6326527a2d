/*
 * Presents one chart data series as a view model, keeping each of its settings as a user attribute
 * on the named chart object through the base class helpers and the chart wrapper service. Enum
 * settings are stored as text and parsed back, with a fixed default when parsing fails. Colors are
 * stored as integers and converted in both directions. Child object names are looked up by type or
 * by fixed position. Setting a conditional color expression also changes three related coloring
 * flags, so they stay consistent with it.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Windows.Media;
using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Composition;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Utilities;
using DrawStyle = BelreVo.Interop.WelleDor.DrawStyle;
using FCPlacement = BelreVo.Interop.WelleDor.FCPlacement;


namespace BelreVo.Platform.Application.ICS.Application.FdsChart
{
    public class FdsChartSeriesPresenter : FdsChartObjectViewModel
    {
        protected override ObjectType ViewObjectType
        {
            get { return ObjectType.FC_DATA; }
        }

        /// <summary>
        /// Returns null instead of a presenter when the chart wrapper reports that the named object
        /// is not connected to the view, so callers must check the result.
        /// </summary>
        public static FdsChartSeriesPresenter CreateConnectedPresenter([UIServices] IServiceProvider services, string objectName)
        {
            Contract.Requires(services != null);
            Contract.Requires(objectName != null);
            return !IsObjectConnectedToview(services.GetServiceOrThrow<IChartWrapper>(), objectName) ? null : new FdsChartSeriesPresenter(services, objectName);
        }

        public FdsChartSeriesPresenter(IServiceProvider services, string objectName)
            : base(services, objectName) { }

        public DrawStyle DrawStyle
        {
            get
            {
                DrawStyle drawStyle;
                // The parse is case-sensitive (ignoreCase is false), so the attribute text must
                // match a member name exactly; empty, null or unknown text gives FC_DRAW_NONE.
                return Enum.TryParse(GetObjectAttribute<string>(FdsChartConstants.DrawStyle), false, out drawStyle) ? drawStyle : DrawStyle.FC_DRAW_NONE;
            }
            
            set
            {
                SetObjectAttribute(new Attribute<DrawStyle>(AttributeType.User, FdsChartConstants.DrawStyle, value));
            }
        }

        /// <summary>
        /// This flag is read and written directly on the chart wrapper rather than through the base
        /// helpers: reads ask for user attributes, and writes pass SetFlags.NoRedraw so that
        /// changing the flag does not redraw the chart.
        /// </summary>
        private static readonly string OutlineColorForcedPropertyName = "ICS$OutlineColorForced";
        internal bool IsOutlineColorForced
        {
            get
            {
                return this.Services.GetServiceOrThrow<IChartWrapper>().
                    GetAttribute<bool>(Name, GetFlags.GET_USER_ATTRS, OutlineColorForcedPropertyName);
            }

            set
            {
                // The wrapper is given the True or False constant text, not a bool, while the
                // getter reads the value back as a bool.
                var strValue = value ? FdsChartConstants.True : FdsChartConstants.False;
                this.Services.GetServiceOrThrow<IChartWrapper>().
                    SetAttribute(Name, SetFlags.NoRedraw, OutlineColorForcedPropertyName, strValue);
            }
        }

        public bool ColorDataContainsSeriesColorIndexValues
        {
            get { return GetObjectAttribute<bool>(FdsChartConstants.ColorIsIndex); }
            set { SetObjectAttribute(new Attribute<bool>(AttributeType.User, FdsChartConstants.ColorIsIndex, value)); }
        }

        public bool IsDataPointColorBasedOnSeriesColorCycle
        {
            get { return GetObjectAttribute<bool>(FdsChartConstants.CycleColorIndexAttributeName); }
            set { SetObjectAttribute(new Attribute<bool>(AttributeType.User, FdsChartConstants.CycleColorIndexAttributeName, value)); }
        }

        public bool IsHighLowLabelVisible
        {
            get { return GetObjectAttribute<bool>(FdsChartConstants.HighLowLabel); }
            set { SetObjectAttribute(new Attribute<bool>(AttributeType.User, FdsChartConstants.HighLowLabel, value)); }
        }

        /// <summary>
        /// Resets the same attribute key that IsHighLowLabelVisible reads and writes.
        /// </summary>
        public void ResetIsHighLowLabelVisible()
        {
            ResetObjectAttribute(FdsChartConstants.HighLowLabel);
        }

        public FCPlacement SeriesValuePlacement
        {
            get
            {
                FCPlacement fCPlacement;
                // Parsing works as in DrawStyle, but the fallback is FC_PLACEMENT_POINT.
                return Enum.TryParse(GetObjectAttribute<string>(FdsChartConstants.SeriesValuePlacement), false, out fCPlacement) ? fCPlacement : FCPlacement.FC_PLACEMENT_POINT;
            }
            set { SetObjectAttribute(new Attribute<FCPlacement>(AttributeType.User, FdsChartConstants.SeriesValuePlacement, value)); }
        }

        public void ResetSeriesValuePlacement()
        {
            ResetObjectAttribute(FdsChartConstants.SeriesValuePlacement);
        }

        /// <summary>
        /// Passes this series' Name to the wrapper, which does the work on the chart object.
        /// </summary>
        public void GetAndSetChildren(IEnumerable<string> childrenNamesFromDrawStyle, IEnumerable<string> unknownChartObjects)
        {
            FdsChartWrapper.GetAndSetChildren(Name, childrenNamesFromDrawStyle, unknownChartObjects);
        }

        public IEnumerable<string> DataChildrenNames
        {
            // Only children of type FC_ARRAY are listed, so the color and X children are included
            // only if they have that type.
            get { return GetChildrenNamesOfType(ObjectType.FC_ARRAY); }
        }

        public string ColorDataChildName
        {
            // Takes the child at a fixed position; when there are too few children,
            // ElementAtOrDefault gives null and the getter returns String.Empty, so callers never
            // see null.
            get { return ChildrenNames.ElementAtOrDefault(FdsChartConstants.IndexOfSeriesColorChild) ?? String.Empty; }
        }

        public string XDataChildName
        {
            // Works the same way as ColorDataChildName, using the X dimension index instead.
            get { return ChildrenNames.ElementAtOrDefault(FdsChartConstants.IndexOfSeriesXDimension) ?? String.Empty; }
        }

        public bool IsConditionalColorUpdatedAutomatically
        {
            get { return GetObjectAttribute<bool>(FdsChartConstants.SeriesConditionalColorAutoUpdateAttributeName); }
            set { SetObjectAttribute(new Attribute<bool>(AttributeType.User, FdsChartConstants.SeriesConditionalColorAutoUpdateAttributeName, value)); }
        }

        public void ResetSeriesColor()
        {
            ResetObjectAttribute(FdsChartConstants.SeriesColor);
        }

        public Color SeriesColor
        {
            get
            {
                // The attribute holds an integer, and FdsChartUtilities converts it in both
                // directions, so the getter and setter use the same encoding.
                return FdsChartUtilities.FdsChartAttributeValueToColor(GetObjectAttribute<int>(FdsChartConstants.SeriesColor));
            }
            set
            {
                SetObjectAttribute(new Attribute<int>(AttributeType.User, FdsChartConstants.SeriesColor, FdsChartUtilities.ColorToFdsChartAttributeValue(value)));
            }
        }

        public void ResetSeriesOutlineColor()
        {
            ResetObjectAttribute(FdsChartConstants.SeriesOutlineColor);
        }

        public Color SeriesOutlineColor
        {
            get
            {
                return FdsChartUtilities.FdsChartAttributeValueToColor(GetObjectAttribute<int>(FdsChartConstants.SeriesOutlineColor));
            }
            set
            {
                SetObjectAttribute(new Attribute<int>(AttributeType.User, FdsChartConstants.SeriesOutlineColor, FdsChartUtilities.ColorToFdsChartAttributeValue(value)));
            }
        }

        public bool IsConditionalColorEnabled
        {
            // The value is worked out rather than stored: it is true whenever the expression is
            // not String.Empty.
            get { return ConditionalColorExpression != String.Empty; }
        }

        public string ConditionalColorExpression
        {
            get { return GetObjectAttribute<string>(FdsChartConstants.SeriesConditionalColorAttributeName); }
            // The setter is private, so outside code has to use SetConditionalColorExpression,
            // which also updates the related flags.
            private set { SetObjectAttribute(new Attribute<string>(AttributeType.User, FdsChartConstants.SeriesConditionalColorAttributeName, value)); }
        }

        public bool IsSeriesVisible
        {
            get { return GetObjectAttribute<bool>("Visible"); }
            // Uses the literal key "Visible" instead of a constant; outside code changes it
            // through SetSeriesVisibility.
            private set { SetObjectAttribute(new Attribute<bool>(AttributeType.User, "Visible", value)); }
        }

        public void SetSeriesVisibility(bool visible)
        {
            IsSeriesVisible = visible;
        }



        /// <summary>
        /// A conditional expression excludes index-based color data and color cycling, so both are
        /// switched off and auto-update is switched on before the expression is written. Each
        /// assignment is a separate attribute write, with the expression written last.
        /// </summary>
        public void SetConditionalColorExpression(string colorExpression)
        {
            Contract.Requires(colorExpression != null);
            IsConditionalColorUpdatedAutomatically = true;
            ColorDataContainsSeriesColorIndexValues = false;
            IsDataPointColorBasedOnSeriesColorCycle = false;
            ConditionalColorExpression = colorExpression;
        }
    }
}
