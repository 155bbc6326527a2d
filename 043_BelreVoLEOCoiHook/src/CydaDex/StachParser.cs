/*
 * Turns per-row or per-column metadata JSON strings from stach data into DataItemFormat objects
 * used for Excel number formatting. GetFormatMetadata picks the IDs for the requested axis and
 * fetches their metadata strings. GetDataItemFormats then deserializes each string into
 * FormatMetadata and builds one DataItemFormat from it. Construction goes through a pair of
 * delegates so that a test can supply FakeDataItemFormatConstructor in place of the real
 * constructor.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.LEO.CoiHook.Stach;
using BelreVo.Utilities.Atlas;
using Newtonsoft.Json;

namespace BelreVo.LEO.CoiHook.CydaDex
{
    public class StachParser
    {
        /// <summary>
        /// Has the same parameter list as the DataItemFormat constructor, so the fake and the real
        /// delegates can be swapped without changing callers.
        /// </summary>
        internal delegate DataItemFormat DataItemFormatConstructor(
            string dataType, 
            string unitLabel, 
            int preferredDecimal, 
            float scaling = 1, 
            string scalingCategory = null, 
            string[] datalinkIds = null, 
            string category = "");

        // This DataItemFormat class doesn't have a parameterless constructor
        // so we can't create empty instances.  This is necessary for us for testing purposes.
        // See the GetDataItemFormat() method below for where we set this up.
        internal static DataItemFormatConstructor FakeDataItemFormatConstructor = null;

        // This is how we actually call the constructor.
        private static DataItemFormatConstructor RealDataItemFormatConstructor = (
            dataType, unitLabel, preferredDecimal, scaling, scalingCategory, datalinkIds, category)
            => new DataItemFormat(dataType, unitLabel, preferredDecimal, scaling, scalingCategory, datalinkIds, category);

        /// <summary>
        /// JSON properties that are missing keep these defaults: null strings, -1 for
        /// preferredDecimal and scaling, an empty datalink list and an empty category.
        /// </summary>
        [Serializable]
        private class FormatMetadata
        {
            [JsonProperty("dataType")]           public string   DataType;
            [JsonProperty("unitLabel")]          public string   UnitLabel;
            [JsonProperty("scalingCategory")]    public string   ScalingCategory;
            [JsonProperty("preferredDecimal")]   public int      PreferredDecimal = -1;
            [JsonProperty("scaling")]            public float    Scaling = -1;
            [JsonProperty("datalinkIds")]        public string[] DatalinkIds = new string[0];
            [JsonProperty("category")]           public string   Category = "";
        };
        
        private static DataItemFormat[] GetFormatMetadata(IStachData table, MetadataFor whichAxis)
        {
            string[] ids;
            if (whichAxis == MetadataFor.ForColumns)
            {
                // rowLabels is left out, so the formats line up with the data columns that
                // Outputter writes.
                ids = table.ColumnIDs.Where(id => id != "rowLabels").ToArray();
            }
            else
            {
                ids = table.RowIDs;
                if (ids == null)
                {
                    // Rows without IDs fall back to r0 to rN-1; for example, three rows give r0,
                    // r1 and r2.
                    Log.Debug("No Row IDs from definitions; will fallback to hardcoded rN IDs");
                    ids = Enumerable.Range(0, table.RowCount).Select(i => $"r{i}").ToArray();
                }
            }

            var metadata = table.GetMetadataForRowsOrColumns(ids, whichAxis);

            return GetDataItemFormats(metadata);
        }

        public static DataItemFormat[] GetFormatMetadata(IStachData table, FormatInfo.ApplyDirection directionOfFormat)
        {
            var whichAxis = directionOfFormat == FormatInfo.ApplyDirection.Columns
                                ? MetadataFor.ForColumns
                                : MetadataFor.ForRows;
            return GetFormatMetadata(table, whichAxis);
        }

        public static DataItemFormat[] GetDataItemFormats(List<string> metadataList)
        {
            // The result has one entry per input string, in the same order.
            DataItemFormat[] result = new DataItemFormat[metadataList.Count()];

            for (int i = 0; i < metadataList.Count(); i++)
            {
                FormatMetadata format = null;
                try
                {
                    var metadata = metadataList[i];
                    if (metadata != null)
                    {
                        format = Newtonsoft.Json.JsonConvert.DeserializeObject<FormatMetadata>(metadata);
                    }
                }
                catch (Exception e)
                {
                    // A deserialization error is logged rather than thrown. That entry, like a
                    // null entry, then gets an all-default FormatMetadata.
                    Log.Error("Failed to deserialize metadata into FormatMetadata", e);
                }

                if (format == null)
                {
                    format = new FormatMetadata();
                }

                result[i] = GetDataItemFormat(format.DataType, format.UnitLabel, format.PreferredDecimal, format.Scaling, format.ScalingCategory, format.DatalinkIds, format.Category);
            }

            return result;
        }

        private static DataItemFormat GetDataItemFormat(string dataType, string unitLabel, int preferredDecimal, float scaling = 1, string scalingCategory = null, string[] datalinkIds = null, string category = "")
        {
            // A fake that is set and returns non-null wins; an unset fake or a null result falls
            // back to the real constructor. GetDataItemFormats always passes every argument, so
            // these parameter defaults are not used on that path.
            return FakeDataItemFormatConstructor?.Invoke(
                       dataType, unitLabel, preferredDecimal,
                       scaling, scalingCategory, datalinkIds, category)
                   ?? RealDataItemFormatConstructor.Invoke(
                       dataType, unitLabel, preferredDecimal, 
                       scaling, scalingCategory, datalinkIds, category);
        }
    }
}
