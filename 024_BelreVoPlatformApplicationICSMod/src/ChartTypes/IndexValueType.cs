using BelreVo.Interop.ZendeNia;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Attribute;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using BelreVo.Platform.Application.ICS.Model.DataDefinition.Fqls;
using BelreVo.Platform.Application.ICS.Model.Util;
using log4net;
using Newtonsoft.Json;
using BelreVo.Platform.Application.ICS.Core.ColorTable;
using BelreVo.Platform.Application.ICS.General.Text;

namespace BelreVo.Platform.Application.ICS.Model.ChartTypes
{
    /// <summary>
    /// Values are implicit (0, 1, 2), so reordering members changes their numbers. The XMLName text
    /// is independent of the member name.
    /// </summary>
    public enum IndexValueType
    {
        [XMLName("Value")] Value,
        [XMLName("CustomIdentifier")] CustomIdentifier,
        [XMLName("PrimaryIdentifier")] PrimaryIdentifier
    }
}
