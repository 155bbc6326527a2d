/*
 * Lists the four categories a chart property can belong to.
 */
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Property.Definition;

namespace BelreVo.Platform.Application.ICS.Model.Property
{
    public enum FdsChartPropertyCategoryType
    {
        BelreVo,
        Template,
        User,
        Series

    }

}
