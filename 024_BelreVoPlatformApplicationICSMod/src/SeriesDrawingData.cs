/*
 * Holds the data for a drawing tied to a chart series, either built empty or filled from a
 * SeriesDrawingTool template entry. It extends the base equality check and data id with the series
 * name, so two drawings that differ only in series are told apart. Both constructors enable the
 * drawing in all chart modes and record this class's version under its own key.
 */
using BelreVo.Platform.Application.ICS.Extensions.DateTimeExtensions;
using BelreVo.Platform.Application.ICS.General.Drawings;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
using Newtonsoft.Json;
using System;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Windows;
using System.Xml.Serialization;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Extensions.DoubleExtensions;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Serialization;
using BelreVo.Platform.Application.ICS.Model.Drawings;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
using BelreVo.Platform.Application.ICS.Utilities;
using log4net;
using Newtonsoft.Json.Linq;
using EnumExtensionMethods = BelreVo.Platform.Application.ICS.Core.EnumExtensionMethods;

namespace BelreVo.Platform.Application.ICS.Model
{
    public class SeriesDrawingData : BaseDrawingData
    {
        #region Members

        /// <summary>
        /// Only stored and returned; it takes no part in IsEqualTo or GetDataId.
        /// </summary>
        private bool _isManagedByParentSeries;
        /// <summary>
        /// Starts empty, but the Series setter accepts null, which GetDataId handles.
        /// </summary>
        private string _series = string.Empty;

        #endregion

        #region Constructor

        /// <summary>
        ///     Default constructor.
        /// </summary>
        public SeriesDrawingData()
        {
            Modes = DrawingChartModes.AllModes;
            _versionNumbers.Add(VersionKey, VersionNum);
        }

        /// <summary>
        ///     Initializes an SeriesDrawingData class from a SeriesDrawingTool class.
        /// </summary>
        /// <param name="tool">The SeriesDrawingTool object used to initialize the SeriesDrawingData class.</param>
        public SeriesDrawingData(BelreVo.Platform.Application.ICS.IcsChartTemplateLib.SeriesDrawingTool tool)
        {
            Name = tool.Name;
            // The tool's Parent becomes Series and its PlotName becomes Parent, so the names shift
            // by one level here.
            Series = tool.Parent;
            Parent = tool.PlotName;

            // Finds the DrawingTools member whose description matches the tool's type text; the
            // success flag is not read.
            EnumExtensionMethods.TryGetEnumFromDescription(
                typeof(DrawingTools), tool.Type, out DrawingTools toolType);
            ToolType = toolType;

            Modes = DrawingChartModes.AllModes;
            _versionNumbers.Add(VersionKey, VersionNum);
        }

        #endregion

        #region Comparison methods

        public override bool IsEqualTo(BaseDrawingData bdd)
        {
            SeriesDrawingData other = bdd as SeriesDrawingData;
            if (other == null)
            {
                return false;
            }

            // Series is compared with string ==, an ordinal, case-sensitive match that treats two
            // nulls as equal.
            return base.IsEqualTo(other) &&
                   Series == other.Series;
        }

        public override int GetDataId()
        {
            // Mixes the series hash into the base id; a null series adds 0, so a base id of 5
            // gives 5 * 397 ^ 0 = 1985.
            return (base.GetDataId() * 397 ^ (_series?.GetHashCode() ?? 0));
        }

        #endregion

        #region Version Info

        public static string VersionKey => "SERIESBASE";

        public static int VersionNum => 2;

        #endregion

        #region Overrides of BaseDrawingData

        public override bool SupportsCustomAttributes()
        {
            return true;
        }

        #endregion

        #region Public Properties

        /// <summary>
        ///     Gets or sets whether the Series is a dependent of a higher level Series.
        /// </summary>
        public bool IsManagedByParentSeries
        {
            get => _isManagedByParentSeries;
            set => _isManagedByParentSeries = value;
        }

        /// <summary>
        ///     Gets or sets the Series for the SeriesDrawingData instance.
        /// </summary>
        [JsonProperty("SERIES")]
        public string Series
        {
            get => _series;
            set => _series = value;
        }

        #endregion
    }

}
