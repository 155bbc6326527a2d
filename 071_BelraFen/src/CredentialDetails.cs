/*
 * Holds a user's name, serial and in-house flag as a fixed, JSON-serializable value. Name and
 * serial are upper-cased on construction, and a trailing one-letter suffix is trimmed from the
 * serial.
 */
using System;
using System.Text.RegularExpressions;
using BelreVo.Utilities.Atlas;
using Newtonsoft.Json;

namespace BelraFen
{
    [JsonObject(MemberSerialization.OptIn)]
    public class CredentialDetails : ICredentialDetails
    {
        [JsonProperty("UserName", Required = Required.Always)]
        private readonly string _userName;
        [JsonProperty("Serial", Required = Required.Always)]
        private readonly string _serial;
        [JsonProperty("IsInhouse", Required = Required.Always)]
        private readonly bool _isInhouse;

        public string UserName
        {
            get { return _userName; }
        }

        public string Serial
        {
            get { return _serial; }
        }

        public bool IsInhouse
        {
            get { return _isInhouse; }
        }

        // Constructor required by JsonConvert.DeserializeObject
        private CredentialDetails()
        {
        }

        /// <summary>
        /// The serial is stripped before it is upper-cased, so the regex sees the raw serial;
        /// userName must not be null, since ToUpper is called on it.
        /// </summary>
        public CredentialDetails(string userName, string serial, bool isInhouse)
        {
            _userName = userName.ToUpper();
            _serial = StripSuffix(serial).ToUpper();
            _isInhouse = isInhouse;
        }

        public string ForDisplay()
        {
            return string.Format("{0}/{1}/{2}", _userName, _serial, _isInhouse);
        }

        public string UserInfo
        {
            get { return _userName + "/" + _serial; }
        }

        private static string StripSuffix(string originalSerial)
        {
            try
            {
                // The match ignores case: digits, an optional n, then an optional c, l or h. So
                // 12345h gives 12345, 12345nc gives 12345n (stored as 12345N), and AB12 fails and
                // is returned unchanged.
                var match = Regex.Match(originalSerial, @"^(\d+[n]?)([clh]?)$", RegexOptions.IgnoreCase);

                return match.Success ? match.Groups[1].ToString() : originalSerial;
            }
            catch (Exception ex)
            {
                Log.Error(ex);
                return originalSerial;
            }
        }
    }
}
