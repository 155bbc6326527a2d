using System;

namespace BelreVo.Platform.Browser.Settings
{
    /// <summary>
    /// Thrown when a requested host setting property does not exist
    /// </summary>
    public class PropertyNotFoundException : Exception
    {
        /// <summary>
        /// Thrown by HostSettingsPropertyMapper.GetProperty for a name it does not know.
        /// </summary>
        public PropertyNotFoundException(string message) : base(message)
        {
        }
    }
}
