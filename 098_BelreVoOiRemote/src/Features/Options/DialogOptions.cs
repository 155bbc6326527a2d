using System.Diagnostics.CodeAnalysis;
using System.Windows;
using BelreVo.OiRemote.Features.Enums;

namespace BelreVo.OiRemote.Features.Options
{
    /// <summary>
    /// UI configuration options specific to the Dialog service.
    /// Extends the base UIOptions class with dialog-specific properties.
    /// </summary>
    [ExcludeFromCodeCoverage]
    public class DialogOptions : UIOptions
    {
        /// <summary>
        /// Gets the type of UI this options instance is configured for.
        /// Returns "dialog" for DialogOptions instances.
        /// </summary>
        public override string Type => "dialog";

        // Size configuration properties (backward compatible design)

        /// <summary>
        /// Gets or sets the dialog width in pixels. This is the primary size property for backward compatibility.
        /// When set without WidthPercent, the dialog uses pixel-based sizing.
        /// </summary>
        public double? WidthPx { get; set; }

        /// <summary>
        /// Gets or sets the dialog height in pixels. This is the primary size property for backward compatibility.
        /// When set without HeightPercent, the dialog uses pixel-based sizing.
        /// </summary>
        public double? HeightPx { get; set; }

        /// <summary>
        /// Gets or sets the dialog width as a percentage of available space.
        /// This is an additive property that works alongside WidthPx for backward compatibility.
        /// When set, the dialog adapts to the host window size.
        /// </summary>
        public double? WidthPercent { get; set; }

        /// <summary>
        /// Gets or sets the dialog height as a percentage of available space.
        /// This is an additive property that works alongside HeightPx for backward compatibility.
        /// When set, the dialog adapts to the host window size.
        /// </summary>
        public double? HeightPercent { get; set; }

        /// <summary>
        /// Gets or sets the preferred size unit for dialog positioning and sizing.
        /// </summary>
        public FeaturePreferredSizeUnit PreferredSizeUnit { get; set; }

        // Modality configuration properties

        /// <summary>
        /// Gets or sets the supported dialog modalities for this feature.
        /// </summary>
        public Modality[] SupportedModes { get; set; }

        /// <summary>
        /// Gets or sets the preferred dialog modality when multiple modes are supported.
        /// </summary>
        public Modality PreferredMode { get; set; }
    }
}
