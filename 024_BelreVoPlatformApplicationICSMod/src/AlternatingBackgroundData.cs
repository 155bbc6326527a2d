using System;
using System.Windows.Media;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// An immutable type that represents alternating background.
    /// </summary>
    [Serializable]
    [JsonObject(MemberSerialization.OptIn)]
    public class AlternatingBackgroundData
    {
        /// <summary>
        /// Gets the mode. The mode indicates what color pallete should be
        /// used when drawing a ChartComponent's alternating background data.
        /// </summary>
        public AlternatingBackgroundMode Mode => _mode;
        /// <summary>
        /// The JSON name is the public property's name rather than the field's, so the serialized
        /// shape follows the property names.
        /// </summary>
        [JsonProperty(nameof(AlternatingBackgroundData.Mode))]
        private readonly AlternatingBackgroundMode _mode;

        /// <summary>
        /// Gets the color that is used when the <see cref="Mode"/> is
        /// Custom.  Can be <code>default(Color)</code> otherwise.
        /// </summary>
        public Color CustomColor => _customColor;
        [JsonProperty(nameof(AlternatingBackgroundData.CustomColor))]
        private readonly Color _customColor;

        /// <summary>
        /// Json.NET calls this constructor and then fills the readonly fields through their
        /// JsonProperty attributes. A missing property leaves its default value.
        /// </summary>
        [JsonConstructor]
        private AlternatingBackgroundData() { }
        /// <summary>
        /// Initializes this type.
        /// </summary>
        /// <param name="mode">The <see cref="AlternatingBackgroundMode"/>. For
        /// Custom mode use <see cref="AlternatingBackgroundMode.Custom"/>,
        /// otherwise <paramref name="customColor"/> is ignored.</param>
        /// <param name="customColor">The color to be used when the mode is
        /// Custom; ignored otherwise.</param>
        public AlternatingBackgroundData(AlternatingBackgroundMode mode, Color customColor = default)
        {
            _mode = mode;
            // The color is stored in every mode, even where it is ignored.
            _customColor = customColor;
        }

        /// <summary>
        /// The default AlternatingBackgroundData; indicates that no alternating background is drawn.
        /// </summary>
        public static readonly AlternatingBackgroundData Default = new AlternatingBackgroundData(AlternatingBackgroundMode.None);
    }
}
