using BelreVo.Platform.Application.ICS.Model.Drawings;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
using Newtonsoft.Json;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Drawings;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// Single-date text box. The text is stored as a configuration option under TextContentId
    /// rather than in a field.
    /// </summary>
    public class SeriesTextBoxDrawingData : PointBasedSeriesDrawingData
    {
        #region Constructor

        public SeriesTextBoxDrawingData()
        {
            // Text is set before ToolType, but the Text setter always tags the option with
            // SeriesTextbox, so the order does not affect the descriptor.
            Text = "Double-click to edit text.\nRight-click to edit options.";
            ToolType = DrawingTools.SeriesTextBox;
            // This adds a third version entry after the base-layer entries, using this type's own
            // key.
            _versionNumbers.Add(VersionKey, VersionNum);
        }

        #endregion

        #region Overrides

        public override bool IsEqualTo(BaseDrawingData bdd)
        {
            var trend = bdd as SeriesTextBoxDrawingData;
            if (trend == null)
            {
                return false;
            }

            return base.IsEqualTo(trend)
                   && Text == trend.Text;
        }

        /// <summary>
        /// Provides an "ID" that can be used to see if two objects
        /// are the same without comparing each field
        /// </summary>
        /// <returns>An int that should be unique for every unique object</returns>
        public override int GetDataId()
        {
            unchecked
            {
                // Text is never null: the getter returns string.Empty when the option is missing
                // or holds a null text.
                return base.GetDataId() * 397 ^ Text.GetHashCode();
            }
        }
        #endregion

        #region Properties

        /// <summary>
        /// The version key for the series text box drawing tool.
        /// This key can be used to go through the drawing toolbox without hard-coding
        /// the version nums for each tool.
        /// </summary>
        public static new string VersionKey
        {
            // The key comes from the tool enum's description, so renaming that description changes
            // the key used in saved data.
            get { return DrawingTools.SeriesTextBox.GetDescription(); }
        }

        public static new int VersionNum
        {
            get { return 2; }
        }

        public const string TextContentId = "TextContent";

        [JsonProperty("TEXT")]
        public string Text
        {
            get
            {
                ConfigurationOption configurationOption = _configurationOptions.GetById(TextContentId);
                if (configurationOption == null)
                {
                    // A missing option, or one holding another component type, reads as empty text
                    // rather than null.
                    return string.Empty;
                }

                var textItem = configurationOption.Value as DataPointComponent<string>;
                if (textItem != null)
                {
                    return textItem.Value ?? string.Empty;
                }
                return string.Empty;
            }
            set
            {
                // The option is created or replaced by id, so repeated sets keep exactly one text
                // entry.
                var pointData = DataPointComponentFactory.CreateDataPointComponent(value, DataType.String);
                var newLinePointOption =
                    new ConfigurationOption<DataPointComponent>(
                        new ConfigurationOptionDescriptor(TextContentId, DrawingTools.SeriesTextBox, ConfigurationOptionType.DataPointComponent),
                        pointData);
                _configurationOptions.AddOrUpdate(newLinePointOption);
            }
        }

        #endregion
    }
}
