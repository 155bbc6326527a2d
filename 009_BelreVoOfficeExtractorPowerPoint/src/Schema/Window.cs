using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using System;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema
{
    /// <summary>
    /// Window
    /// </summary>
    public partial class Window
    {
        /// <summary>
        /// Active
        /// </summary>
        public Boolean? Active { get; set; }
        /// <summary>
        /// Caption
        /// </summary>
        public String Caption { get; set; }
        /// <summary>
        /// WindowState
        /// </summary>
        public WindowState? WindowState { get; set; }
        /// <summary>
        /// Width
        /// </summary>
        public Single? Width { get; set; }
        /// <summary>
        /// Height
        /// </summary>
        public Single? Height { get; set; }
        /// <summary>
        /// Top
        /// </summary>
        public Single? Top { get; set; }
        /// <summary>
        /// Left
        /// </summary>
        public Single? Left { get; set; }
        /// <summary>
        /// View
        /// </summary>
        public View View { get; set; }
    }
}
