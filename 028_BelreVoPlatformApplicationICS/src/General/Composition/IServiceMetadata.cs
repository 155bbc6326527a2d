/*
 * Metadata contract with a single flag, IsOnline, whose declared DefaultValue is false.
 */
using System.ComponentModel;

namespace BelreVo.Platform.Application.ICS.General.Composition
{
    /// <summary>
    /// Additional service metadata:
    /// </summary>
    public interface IServiceMetadata
    {
        [DefaultValue(false)]
        bool IsOnline { get; }
    }
}
