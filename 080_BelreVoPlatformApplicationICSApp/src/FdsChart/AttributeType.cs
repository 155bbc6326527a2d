using MSG = global::BelreVo.Platform.Application.ICS.Application.Services.Messaging;
using SER = global::BelreVo.Platform.Application.ICS.Service.Serialization;

namespace BelreVo.Platform.Application.ICS.Application.FdsChart
{
    /// <summary>
    /// User is value 0, so it is the default for an unset attribute type.
    /// </summary>
    public enum AttributeType
    {
        User,
        Application
    }
}
