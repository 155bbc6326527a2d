/*
 * Converts BatchPreferences to and from JSON through a private proxy. Serialize copies the batch
 * options, export options and default job type into the proxy and stamps it with the current
 * format version. Deserialize reads the proxy back into a new BatchPreferences and ignores the
 * stored version. Any failure while parsing is logged together with the input text and returned as
 * null instead of being thrown.
 */
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Batching;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Exporting;
using JetBrains.Annotations;
using log4net;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.Batching
{
    public class BatchPreferencesSerializer
    {
        public string Serialize(
            [NotNull] BatchPreferences preferences)
        {
            Contract.Requires(preferences != null);
            Contract.Ensures(Contract.Result<string>() != null);

            var proxy = new BatchPreferencesSerializationProxy
            {
                BatchOptions = preferences.BatchOptions,
                DefaultJobType = preferences.DefaultJobType,
                ExportOptions = preferences.ExportOptions,
                Version = (int)Version.CurrentVersion
            };

            return JsonConvert.SerializeObject(proxy);
        }

        public BatchPreferences Deserialize(
            [NotNull] string serializedPreferences)
        {
            Contract.Requires(serializedPreferences != null);

            try
            {
                // For the JSON literal null this gives a null proxy. The member access below then
                // throws inside the try, so the method also returns null.
                var proxy = JsonConvert.DeserializeObject<BatchPreferencesSerializationProxy>(serializedPreferences);

                return new BatchPreferences(
                    proxy.BatchOptions,
                    proxy.ExportOptions,
                    proxy.DefaultJobType);
            }
            catch (System.Exception e)
            {
                Log.Error($"Failed to parse BatchPreferences JSON; Input: {serializedPreferences}", e);
                return null;
            }
        }

        /// <summary>
        /// OptIn means only members marked JsonProperty are read or written. Their keys come from
        /// nameof, so renaming a field changes the JSON key and breaks reading older text.
        /// </summary>
        [JsonObject(MemberSerialization.OptIn)]
        private class BatchPreferencesSerializationProxy
        {
            [JsonProperty(nameof(Version))]
            public int Version;

            [JsonProperty(nameof(BatchOptions))]
            public BatchOptions BatchOptions;

            [JsonProperty(nameof(ExportOptions))]
            public ExportOptions ExportOptions;

            /// <summary>
            /// This member is read and written through a custom converter instead of Json.NET's
            /// default enum handling.
            /// </summary>
            [JsonProperty(nameof(DefaultJobType))]
            [JsonConverter(typeof(EnumTypeDescriptionJsonConverter<BatchJobType>))]
            public BatchJobType DefaultJobType;
        }

        /// <summary>
        /// DevelopmentVersion is -1 and InitialVersion is 0. CurrentVersion is an alias for -1.
        /// </summary>
        private enum Version
        {
            DevelopmentVersion = -1,
            InitialVersion = 0,
            CurrentVersion = DevelopmentVersion
        }

        public BatchPreferencesSerializer() { }

        private static readonly ILog Log = LogManager.GetLogger(typeof(BatchPreferencesSerializer));
    }
}
