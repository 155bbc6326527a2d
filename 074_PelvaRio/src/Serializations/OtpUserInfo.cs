/*
 * Describes the nested JSON shape of the user info: usernames map to users, users map serials, and
 * serials map device IDs to device records. Both device dates are read through DateTimeConverter.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Security.Authentication;

namespace PelvaRio.Serializations
{
    public class Device
    {
        [JsonProperty("friendlyName")]
        public string FriendlyName { get; set; }

        [JsonProperty("createdDate")]
        [JsonConverter(typeof(DateTimeConverter))]
        public DateTime CreatedDate { get; set; }

        [JsonProperty("lastLoginDate")]
        [JsonConverter(typeof(DateTimeConverter))]
        public DateTime LastLoginDate { get; set; }
    }

    public class Serial
    {
        /// <summary>
        /// Required.AllowNull requires the key to be present in the JSON, but its value may be
        /// null, giving a null DeviceLimit.
        /// </summary>
        [JsonProperty("deviceLimit", Required = Required.AllowNull)]
        public int? DeviceLimit { get; set; }

        [JsonProperty("devices")]
        public Dictionary<string, Device> DeviceMap { get; set; }
    }
    
    public class User
    {
        [JsonProperty("serials")]
        public Dictionary<string, Serial> SerialMap { get; set; }
    }

    /// <summary>
    /// Map of user information.
    /// Key: user domain name value: other metadata about user
    /// </summary>
    public class OtpUserInfo
    {
        [JsonProperty("usernames")]
        public Dictionary<string, User> UserMap { get; set; }
    }
}
