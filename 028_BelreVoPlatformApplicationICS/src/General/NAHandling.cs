using BelreVo.Platform.Application.ICS.Core;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    /// This enum is used to specify whether Ive unsync'd data should be carried forward in the case where some series do and some don't have data
    /// </summary>
    public enum NAHandling
    {
        /// <summary>
        /// The display text comes from GeneralResources under these keys.
        /// </summary>
        [DisplayDescription("CarryForward", typeof (GeneralResources))]
        CarryForward,
        /// <summary>
        /// Series that have no data at a date are left without a value.
        /// </summary>
        [DisplayDescription("NoCarryForward", typeof (GeneralResources))]
        NoCarryForward,
        /// <summary>
        /// Carries values forward, but only up to the most recent point.
        /// </summary>
        [DisplayDescription("CarryForwardUntilMostRecent", typeof (GeneralResources))]
        CarryForwardUntilMostRecent
    }
}
