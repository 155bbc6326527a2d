namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema {
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using System;

    /// <summary>
    /// PictureFormat
    /// </summary>
    public partial class PictureFormat {

        /// <summary>
        /// Brightness
        /// </summary>
        public Single? Brightness { get; set; }
        /// <summary>
        /// Contrast
        /// </summary>
        public Single? Contrast { get; set; }
        /// <summary>
        /// Crop
        /// </summary>
        public Crop Crop { get; set; }
        /// <summary>
        /// CropLeft
        /// </summary>
        public Single? CropLeft { get; set; }
        /// <summary>
        /// CropTop
        /// </summary>
        public Single? CropTop { get; set; }
        /// <summary>
        /// CropRight
        /// </summary>
        public Single? CropRight { get; set; }
        /// <summary>
        /// CropBottom
        /// </summary>
        public Single? CropBottom { get; set; }
        /// <summary>
        /// ColorType
        /// </summary>
        public PictureColorType? ColorType { get; set; }
        /// <summary>
        /// TransparencyColor
        /// </summary>
        public Single? TransparencyColor { get; set; }
        /// <summary>
        /// TransparentBackground
        /// </summary>
        public Boolean? TransparentBackground { get; set; }
    }
}
