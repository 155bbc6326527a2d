using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    /// This class encapsulates the different "quick labels" that can be applied to a series.
    /// They are laid out semi-flexibly in some cases, as some changes can only be made to some series, based on their ChartMode, Frequency, etc.
    /// This is all externally defined and internally implemented, so use the that documentation when messing around with any of this.
    /// This class effectively ignores that quick lables can be disabled.
    /// </summary>
    public class SeriesQuickLabelsData : Dictionary<string, string>
    {
        #region Preset Values
        /// <summary>
        /// The Position value set here is overwritten in the copy returned by GetQuickLabelData
        /// based on the axis and the reversal.
        /// </summary>
        public static readonly SeriesQuickLabelsData LastValueOnAxisLabelType = new SeriesQuickLabelsData( new Dictionary<SeriesQuickLabelAttribute, object>
        {
            {SeriesQuickLabelAttribute.Enabled, true },
            {SeriesQuickLabelAttribute.Position, 2 },
            {SeriesQuickLabelAttribute.RightPositionModifier, 3 },
            {SeriesQuickLabelAttribute.LeftPositionModifier, 3 },
            {SeriesQuickLabelAttribute.UsesTextBox, true },
            {SeriesQuickLabelAttribute.TextBoxDisplayStyle, 6 },
            {SeriesQuickLabelAttribute.TextBoxFGStyle, 5 },
            {SeriesQuickLabelAttribute.FollowsSeriesColor, false  },
            {SeriesQuickLabelAttribute.TextBoxBGColorFollowsSeries, true },
            {SeriesQuickLabelAttribute.MaximumColorContrast, true },
            {SeriesQuickLabelAttribute.Text, "<FDSLastY>"},
            {SeriesQuickLabelAttribute.VerticalPosition, 2 }
        } );

        public static readonly SeriesQuickLabelsData LastValueLabelType = new SeriesQuickLabelsData( new Dictionary<SeriesQuickLabelAttribute, object>
        {
            {SeriesQuickLabelAttribute.Enabled, true },
            {SeriesQuickLabelAttribute.Text, "<FDSLastY>"},
            {SeriesQuickLabelAttribute.UsesTextBox, false },
            {SeriesQuickLabelAttribute.RightPositionModifier, 0 },
            {SeriesQuickLabelAttribute.FollowsSeriesColor, true  },
            {SeriesQuickLabelAttribute.Position, 2 }
        } );

        public static readonly SeriesQuickLabelsData IdentifierLabelType = new SeriesQuickLabelsData( new Dictionary<SeriesQuickLabelAttribute, object>
        {
            {SeriesQuickLabelAttribute.Enabled, true },
            {SeriesQuickLabelAttribute.Text, "<ID>"},
            {SeriesQuickLabelAttribute.UsesTextBox, false },
            {SeriesQuickLabelAttribute.RightPositionModifier, 0 },
            {SeriesQuickLabelAttribute.FollowsSeriesColor, true  },
            {SeriesQuickLabelAttribute.Position, 2 }
        } );

        public static readonly SeriesQuickLabelsData YieldCurveDateType = new SeriesQuickLabelsData( new Dictionary<SeriesQuickLabelAttribute, object>
        {
            {SeriesQuickLabelAttribute.Enabled, true },
            {SeriesQuickLabelAttribute.UsesTextBox, false },
            {SeriesQuickLabelAttribute.RightPositionModifier, 0 },
            {SeriesQuickLabelAttribute.FollowsSeriesColor, true  },
            {SeriesQuickLabelAttribute.Position, 2 },
            {SeriesQuickLabelAttribute.Text, "<YIELDCURVEDATE>"}
        } );

        public static readonly SeriesQuickLabelsData EmptyLabelType = new SeriesQuickLabelsData( new Dictionary<SeriesQuickLabelAttribute, object>
        {
            {SeriesQuickLabelAttribute.Enabled, false },
        } );
        #endregion // Preset Values

        /// <summary>
        /// Creates an independent copy of the given label data.
        /// </summary>
        internal SeriesQuickLabelsData( SeriesQuickLabelsData source ) : base( source )
        {
        }

        /// <summary>
        /// Writes one entry for every enum value, which keeps the key set the same across all
        /// presets. Explicit values are converted with ToString: true becomes "True" and an
        /// explicit null stays null. Add throws if two attributes map to the same name.
        /// </summary>
        private SeriesQuickLabelsData( IDictionary<SeriesQuickLabelAttribute, object> data )
        {
            foreach (SeriesQuickLabelAttribute attr in Enum.GetValues( typeof( SeriesQuickLabelAttribute ) ))
            {
                if (data.ContainsKey( attr ))
                {
                    this.Add( attr.GetFdsAttribute(), data[attr] != null ? data[attr].ToString() : null );
                }
                else
                {
                    this.Add( attr.GetFdsAttribute(), attr.GetDefaultValue().ToString() );
                }
            }
        }

        #region End Of Line Label Attribute Names

        /// <summary>
        /// Built lazily, once, from the same enum-to-name mapping the presets use, so it always
        /// matches their keys.
        /// </summary>
        private static readonly Lazy<HashSet<string>> _endOfLineLabelAttrs = new Lazy<HashSet<string>>( () =>
        {
            HashSet<string> retVal = new HashSet<string>();
            foreach (SeriesQuickLabelAttribute attr in typeof(SeriesQuickLabelAttribute).EnumAsEnumerable<SeriesQuickLabelAttribute>())
            {
                retVal.Add( attr.GetFdsAttribute() );
            }

            return retVal;
        } );

        /// <summary>
        /// A set that contains all the attribute names used by end of line label types
        /// </summary>
        public static HashSet<string> EndOfLineLabelAttributes
        {
            get
            {
                return _endOfLineLabelAttrs.Value;
            }
        }

        #endregion // End Of Line Label Attribute Names
    }

    /// <summary>
    /// This primarily used to do some special, dynamic edits to series quick labels. 
    /// This class handle which goes to the chart, and which is the displayed. 
    /// This object should be requested every time the line setup is redone, and only sent to Charts when it has been changed. 
    /// It uses the updated axis position to make changes.
    /// </summary>
    public class SeriesEndOfLineLabelsMode
    {
        /// <summary>
        /// Sets the axis information, which is needed to make the correct mode query
        /// </summary>
        /// <param name="num">Axis number</param>
        /// <param name="reversed">Is reversed</param>
        public void SetAxisInfo( int num, bool reversed )
        {
            this._seriesAxisNum = num;
            this._reversed = reversed;
        }

        /// <summary>
        /// This returns the shared preset instance itself, except for LatestValueOnAxis, where a
        /// copy is returned with its own Position entry set from the axis setting.
        /// It also throws for UseChartLabels and Custom.
        /// </summary>
        public SeriesQuickLabelsData GetQuickLabelData()
        {
            SeriesQuickLabelsData retVal = this.ModeSentToChart.QuickLabelData();
            if (this.ModeSentToChart == EndOfLineLabelsType.LatestValueOnAxis)
            {
                retVal = new SeriesQuickLabelsData( retVal );
                // Sigh hack, the display modes string values are 1/2. Which the chart counts left vs. right. Except no one ever reverses the left/right scale.
                // this means that we need to flip to right. We could just add additional modes, but we don't intend this object to be used beyond a small number of levels of indirection/
                // so it should be difficult to update in our current code.
                int position;
                // Axes 0 and 1 default to position 2 and axis 2 defaults to position 1. Reversal
                // swaps the two. Any other axis number uses 2. For example, axis 2 with reversed
                // true gives position 2.
                switch (this._seriesAxisNum)
                {
                    case 0:
                    case 1:
                        position = this._reversed ? 1 : 2;
                        break;
                    case 2:
                        position = this._reversed ? 2 : 1;
                        break;
                    default:
                        position = 2;
                        break;
                }

                // Written with invariant culture so the chart always gets plain digits.
                retVal[SeriesQuickLabelAttribute.Position.GetFdsAttribute()] = position.ToString( System.Globalization.CultureInfo.InvariantCulture );
            }

            return retVal;
        }

        #region Properties

        public EndOfLineLabelsType ModeSentToChart
        {
            get
            {
                return this._modeSentToChart;
            }
        }

        public EndOfLineLabelsType DisplayedMode
        {
            get
            {
                return this._dispalyedMode;
            }
        }

        #endregion // Properties

        #region Constructors
        /// <summary>
        /// DisplayedMode keeps the series setting, possibly UseChartLabels. ModeSentToChart
        /// resolves UseChartLabels to the chart-level setting. If the chart setting is also
        /// UseChartLabels, QuickLabelData throws later.
        /// </summary>
        public SeriesEndOfLineLabelsMode( EndOfLineLabelsType seriesLevelSetting, EndOfLineLabelsType chartLevelSetting, bool needsTicker )
        {
            this._dispalyedMode = seriesLevelSetting;
            this._modeSentToChart = seriesLevelSetting == EndOfLineLabelsType.UseChartLabels ? chartLevelSetting : seriesLevelSetting;

            // Workaround around a DDS bug, which passes empty value quicklabels which don't work correctly, so we replace those with none
            if (this._modeSentToChart == EndOfLineLabelsType.Identifier && !needsTicker)
            {
                this._modeSentToChart = EndOfLineLabelsType.None;
            }
        }

        #endregion // Constructors
        #region Private Members
        #region Mutable
        /// <summary>
        /// Set through SetAxisInfo. Until it is called, axis 0 and not reversed are used, which
        /// gives position 2.
        /// </summary>
        private int _seriesAxisNum;
        private bool _reversed;
        #endregion // Mutable
        #region Immutable
        private readonly EndOfLineLabelsType _modeSentToChart;
        private readonly EndOfLineLabelsType _dispalyedMode;
        #endregion // Immutable

        #endregion // Private Members
    }

    /// <summary>
    /// Extension to the EndOfLineLabelsType enum
    /// </summary>
    public static class SeriesQuickLabelsEnumExtensionMethods
    {
        /// <summary>
        /// Converts the enum to the array of quick labels that should be used
        /// </summary>
        public static SeriesQuickLabelsData QuickLabelData( this EndOfLineLabelsType type )
        {
            // Returns shared preset instances, not copies.
            switch (type)
            {
                case EndOfLineLabelsType.LatestValueOnAxis:
                    return SeriesQuickLabelsData.LastValueOnAxisLabelType;
                case EndOfLineLabelsType.Identifier:
                    return SeriesQuickLabelsData.IdentifierLabelType;
                case EndOfLineLabelsType.None:
                    return SeriesQuickLabelsData.EmptyLabelType;
                case EndOfLineLabelsType.LatestValue:
                    return SeriesQuickLabelsData.LastValueLabelType;
                case EndOfLineLabelsType.YieldCurveDate:
                    return SeriesQuickLabelsData.YieldCurveDateType;
                case EndOfLineLabelsType.UseChartLabels:
                    throw new InvalidOperationException( "When setting a series to UseChartLabels, you should just be resetting all the series QuickLabelAttributes to defaults, not using a SeriesQuickLabelsData object" );
                case EndOfLineLabelsType.Custom:
                    throw new InvalidOperationException( "If the user is using custom QuickLabels we not be setting anything" );
                default:
                    throw new System.NotImplementedException();
            }
        }

        /// <summary>
        /// This to make certain early decisions. 
        /// Some event label setups are dynamic, and thus are recalculated, and this property indicates whether that is necessary.
        /// </summary>
        public static bool HasDynamicPosition( this EndOfLineLabelsType type )
        {
            // Only LatestValueOnAxis has a position that depends on the axis. Undefined enum
            // values throw.
            switch (type)
            {
                case EndOfLineLabelsType.None:
                case EndOfLineLabelsType.LatestValue:
                case EndOfLineLabelsType.Identifier:
                case EndOfLineLabelsType.Custom:
                case EndOfLineLabelsType.UseChartLabels:
                case EndOfLineLabelsType.YieldCurveDate:
                    return false;
                case EndOfLineLabelsType.LatestValueOnAxis:
                    return true;
                default:
                    throw new ArgumentOutOfRangeException( "type" );
            }
        }

        /// <summary>
        /// Converts the ItemLabel attribute to an EndOfLabelType enum
        /// </summary>
        public static EndOfLineLabelsType? ParseEndOfLineLabels( this string xmlName )
        {
            // Returns null for a null name or an unknown name. Every enum value must carry
            // XMLNameAttribute, otherwise GetAttribute may fail while the loop is running.
            if (xmlName != null)
            {
                foreach (EndOfLineLabelsType eolLabels in typeof( EndOfLineLabelsType ).EnumAsEnumerable<EndOfLineLabelsType>())
                {
                    if (xmlName == eolLabels.GetAttribute<XMLNameAttribute>().Name)
                    {
                        return eolLabels;
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// These names are the dictionary keys used by SeriesQuickLabelsData and
        /// EndOfLineLabelAttributes. They must stay unique, or the preset constructors throw on
        /// Add.
        /// </summary>
        public static string GetFdsAttribute( this SeriesQuickLabelAttribute type )
        {
            switch (type)
            {
                case SeriesQuickLabelAttribute.Enabled:
                    return "SeriesQuickLabel";
                case SeriesQuickLabelAttribute.Position:
                    return "SeriesQuickLabelPosition";
                case SeriesQuickLabelAttribute.RightPositionModifier:
                    return "SeriesQuickLabelRightPositionModifier";
                case SeriesQuickLabelAttribute.LeftPositionModifier:
                    return "SeriesQuickLabelLeftPositionModifier";
                case SeriesQuickLabelAttribute.UsesTextBox:
                    return "SeriesQuickLabelTextBox";
                case SeriesQuickLabelAttribute.TextBoxDisplayStyle:
                    return "SeriesQuickLabelTextBoxDisplayStyle";
                case SeriesQuickLabelAttribute.TextBoxFGStyle:
                    return "SeriesQuickLabelTextBoxFGStyle";
                case SeriesQuickLabelAttribute.FollowsSeriesColor:
                    return "SeriesQuickLabelColorFollowsSeriesColor";
                case SeriesQuickLabelAttribute.TextBoxBGColorFollowsSeries:
                    return "SeriesQuickLabelTextBoxBGColorFollowsSeriesColor";
                case SeriesQuickLabelAttribute.Text:
                    return "SeriesQuickLabelText";
                case SeriesQuickLabelAttribute.MaximumColorContrast:
                    return "SeriesQuickLabelColorMaximumContrast";
                case SeriesQuickLabelAttribute.VerticalPosition:
                    return "SeriesQuickLabelVerticalPosition";
                default:
                    throw new System.NotImplementedException();
            }
        }

        /// <summary>
        /// The defaults apply to attributes a preset leaves out. They are converted with ToString,
        /// so booleans become "True" or "False".
        /// </summary>
        public static object GetDefaultValue( this SeriesQuickLabelAttribute type )
        {
            switch (type)
            {
                case SeriesQuickLabelAttribute.Enabled:
                    return false;
                case SeriesQuickLabelAttribute.Position:
                    return 2;
                case SeriesQuickLabelAttribute.RightPositionModifier:
                    return 0;
                case SeriesQuickLabelAttribute.LeftPositionModifier:
                    return 0;
                case SeriesQuickLabelAttribute.UsesTextBox:
                    return false;
                case SeriesQuickLabelAttribute.TextBoxDisplayStyle:
                    return 0;
                case SeriesQuickLabelAttribute.TextBoxFGStyle:
                    return 0;
                case SeriesQuickLabelAttribute.FollowsSeriesColor:
                    return true;
                case SeriesQuickLabelAttribute.TextBoxBGColorFollowsSeries:
                    return false;
                case SeriesQuickLabelAttribute.Text:
                    return "<FDSLabel>";
                case SeriesQuickLabelAttribute.MaximumColorContrast:
                    return false;
                case SeriesQuickLabelAttribute.VerticalPosition:
                    return 0;
                default:
                    throw new NotImplementedException();
            }
        }
    }
}
