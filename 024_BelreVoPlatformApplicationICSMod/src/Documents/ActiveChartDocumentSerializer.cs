using System;
using System.Diagnostics.Contracts;
using System.IO;
using System.Text;
using log4net;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.Platform.Application.ICS.Model.Documents
{
    /// <summary>
    /// Helper class for (de)serializaing the state of an active chart document
    /// </summary>
    internal class ActiveChartDocumentSerializer
    {
        /// <summary>
        /// Data stored alongside the chart under a single extra JSON field, with a version so older
        /// saves can be upgraded.
        /// </summary>
        [JsonObject(MemberSerialization.OptIn)]
        private class ActiveChartInfoSerializationProxy
        {
            public const string FieldName = "ActiveChartInfo";

            [JsonProperty("Version")]
            public int Version;

            [JsonProperty("Styleset")]
            public StylesetDocument Styleset;

            [JsonProperty("ReferenceData")]
            public string ReferenceData;
        }

        private static readonly ILog Log = LogManager.GetLogger(typeof(ActiveChartDocumentSerializer));
        private const int InitialVersion = 0;
        private const int StylesetVersion = 1;
        private const int ReferenceVersion = 2; // Upgrade version adds the reference data. 
        /// <summary>
        /// Raise this with each new version and add a matching step to Upgrade.
        /// </summary>
        private const int CurrentVersion = ReferenceVersion;

        public string Serialize(ActiveChartDocument doc)
        {
            Contract.Requires(doc != null);
            Contract.Ensures(Contract.Result<string>() != null);

            // Create the serializable info object.
            var activeChartInfo = new ActiveChartInfoSerializationProxy
            {
                Version = CurrentVersion,
                Styleset = doc.Styleset,
                ReferenceData = doc.ReferenceData
            };

            // Create a temporary JSON serializer with minimal formatting (until entire structure is created).
            JsonSerializer serializer = JsonSerializer.Create(new JsonSerializerSettings { Formatting = Formatting.None });

            // Create JSON object for the existing chart document    
            JObject chartJson = JObject.FromObject(doc.Chart, serializer);

            // Create a JSON sub-object for the serializable info object and attach it into the chart JSON object
            JObject activeChartInfoJson = JObject.FromObject(activeChartInfo, serializer);
            // The info is nested inside the chart's own JSON object, so ChartDocument must not
            // have a member of the same name.
            chartJson[ActiveChartInfoSerializationProxy.FieldName] = activeChartInfoJson;

            // Serialize the entire structure
            var serializedJson = new StringBuilder();
            using (TextWriter stringWriter = new StringWriter(serializedJson))
            using (JsonWriter jsonWriter = new JsonTextWriter(stringWriter))
                chartJson.WriteTo(jsonWriter);

            return serializedJson.ToString();
        }

        public ActiveChartDocument Deserialize(string serializedDoc)
        {
            Contract.Requires(serializedDoc != null);
            Contract.Ensures(Contract.Result<ActiveChartDocument>() != null);

            // Deserialize the chart document info.
            JObject chartJson;
            try
            {
                chartJson = JObject.Parse(serializedDoc);
            }
            catch (JsonException e)
            {
                // Unparseable input yields an empty document rather than an exception; the whole
                // input is written to the log.
                Log.Error($"Failed to parse ActiveChartDocument JSON; Input: {serializedDoc}", e);
                return ActiveChartDocument.Empty;
            }

            // Detach the active chart info to be deserialized separately, if any. Note that older ICS chart sessions will
            // have no active chart info.
            JObject activeChartInfoJson = chartJson[ActiveChartInfoSerializationProxy.FieldName] as JObject;
            // Removed before the chart is read so ChartDocument never sees the extra field.
            chartJson.Remove(ActiveChartInfoSerializationProxy.FieldName);

            // Deserialize the info object, if the JSON object was found. Create an empty implementation otherwise.
            ActiveChartInfoSerializationProxy activeChartInfo = null;
            if (activeChartInfoJson != null)
            {
                try
                {
                    activeChartInfo = activeChartInfoJson.ToObject<ActiveChartInfoSerializationProxy>();
                }
                catch (JsonException e)
                {
                    Log.Error($"Failed to parse ActiveChartInfo JSON; Input: {serializedDoc}", e);
                }
            }

            // Missing or broken info is treated as version 0, which Upgrade brings up to the
            // current version with empty reference data.
            if (activeChartInfo == null)
            {
                activeChartInfo = new ActiveChartInfoSerializationProxy();
            }

            // Must run before the result is built, so that ReferenceData is never null when it
            // reaches the constructor's contract.
            Upgrade(activeChartInfo);

            ChartDocument chartDoc;
            try
            {
                chartDoc = chartJson.ToObject<ChartDocument>();
            }
            catch (JsonException e)
            {
                Log.Error($"Failed to parse ChartDocument JSON; Input: {serializedDoc}", e);
                return ActiveChartDocument.Empty;
            }

            return new ActiveChartDocument(chartDoc, activeChartInfo.Styleset, activeChartInfo.ReferenceData);
        }

        /// <summary>
        /// Upgrades active document to match the latest version.
        /// </summary>
        private void Upgrade(ActiveChartInfoSerializationProxy activeChartInfo)
        {
            // Steps run in order and each raises the version, so an old save passes through every
            // later step in one call.
            if (activeChartInfo.Version == InitialVersion)
            {
                // The data created in this version is not compatible with future versions.
                // We need to increment the version to allow upgrade to proceed further.
                activeChartInfo.Version = StylesetVersion;
            }

            if (activeChartInfo.Version == StylesetVersion)
            {
                // Version 1 saves have no reference data; empty is used so ActiveChartDocument's
                // non-null rule holds.
                activeChartInfo.ReferenceData = string.Empty;
                activeChartInfo.Version = ReferenceVersion;
            }
        }
    }
}
