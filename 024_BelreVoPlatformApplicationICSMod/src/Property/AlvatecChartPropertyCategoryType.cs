using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Categories;
using BelreVo.Platform.Application.ICS.Model.Property.Definition;
using BelreVo.Platform.IcsAppBase.Logging;

namespace BelreVo.Platform.Application.ICS.Model.Property
{
    /// <summary>
    /// The source a property category belongs to, such as vendor-supplied, template, user or
    /// series.
    /// </summary>
    public enum AlvatecChartPropertyCategoryType
    {
        BelreVo,
        Template,
        User,
        Series

    }

}
