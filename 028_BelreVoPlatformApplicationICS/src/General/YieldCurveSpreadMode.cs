/*
 * Five yield-curve spread modes, with EnumTypeDescriptionJsonConverter for JSON; each Description
 * matches its member name, while several DisplayDescription keys do not.
 */
using System.ComponentModel;
using BelreVo.Platform.Application.ICS.Core;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace BelreVo.Platform.Application.ICS.General
{
    [JsonConverter(typeof(EnumTypeDescriptionJsonConverter<YieldCurveSpreadMode>))]
    public enum YieldCurveSpreadMode
    {
        [Description("FromEarliest")]
        [DisplayDescription("FromEarliest", typeof(GeneralResources))]
        FromEarliest,
        
        [Description("FromLatest")]
        [DisplayDescription("From Latest", typeof(GeneralResources))]
        FromLatest,
        
        [Description("Sequential")]
        [DisplayDescription("Sequential", typeof(GeneralResources))]
        Sequential,
        
        /// <summary>
        /// The Description keeps the member name AgainstSpecificSeries, while the resource key is
        /// SpecificCurve.
        /// </summary>
        [Description("AgainstSpecificSeries")]
        [DisplayDescription("SpecificCurve", typeof(GeneralResources))]
        AgainstSpecificSeries,
        
        /// <summary>
        /// BaseCurve is the only member with ApplicationControlledOption, and its resource key is
        /// PrimaryCurve.
        /// </summary>
        [Description("BaseCurve")]
        [DisplayDescription("PrimaryCurve", typeof(GeneralResources))]
        [ApplicationControlledOption]
        BaseCurve
    }
}
