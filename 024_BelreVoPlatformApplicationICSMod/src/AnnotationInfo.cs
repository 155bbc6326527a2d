using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
using System.Collections.Generic;


namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// The Idea is to take all the common data from the chart model classes and put them here. So it can
    /// be stored as a structure chart component model can host,
    /// </summary>
    public struct AnnotationInfo
    {
        /// <summary>
        /// Every member is auto-implemented, so default(AnnotationInfo) has null Filters,
        /// Attributes, Checkboxes and strings. Copying the struct shares these lists and the
        /// dictionary between the copies.
        /// </summary>
        public bool plot { get; set; }
        public string Name { get; set; }
        public string FriendlyName { get; set; }
        public string Path { get; set; }
        public List<FilterInfo> Filters { get; set; }
        public Dictionary<string, string> Attributes { get; set; }
        public List<string> Checkboxes { get; set; }
        public bool Filterable { get; set; }
        public bool Tooltipable { get; set; }
    }
}
