/*
 * Lists three index value kinds, each with an XMLName attribute equal to its member name. Having
 * no explicit numbers, they take 0, 1 and 2 in declaration order.
 */
using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Attribute;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using log4net;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.ChartTypes
{
    public enum IndexValueType
    {
        [XMLName("Value")] Value,
        [XMLName("CustomIdentifier")] CustomIdentifier,
        [XMLName("PrimaryIdentifier")] PrimaryIdentifier
    }
}
