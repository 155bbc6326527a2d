/*
 * Process-wide holder for configuration strings, the fuel service map and the currency list,
 * reached through a single instance created on first access; all three members start null until
 * assigned.
 */
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Security.Permissions;
using System.Security;
using BelreVo.QRLib.Data;
using BelreVo.QRLib.Report;

namespace QuickReportUI
{
    class Repository
    {
        private static Repository instance;
        private Repository() { }

        public static Repository Instance
        {
            get
            {
                if (instance == null)
                    instance = new Repository();

                return instance;
            }
        }

        /// <summary>
        /// Returns defaultValue when no dictionary is set or the key is absent; a key that is
        /// present with a null value returns null.
        /// </summary>
        public string GetConfig(string key, string defaultValue)
        {
            if ( Configuration == null )
                return defaultValue;

            string Value;
            if (!Configuration.TryGetValue(key, out Value))
                return defaultValue;
            return Value;
        }

        public Dictionary<string, string> Configuration { get; set; }
        public FuelServiceInfo FuelServiceInfo { get; set; }
        public List<Identifier> LsCurrency { get; set; }
    }
}
