/*
 * Maps a JSON parameter object onto typed fields, gives it value equality, and turns a JSON string
 * into an instance through a static helper. Equality compares all four fields, with the dataset
 * list compared element by element, while the hash uses only the URL parameter and the dataset
 * list.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;

namespace SyneTia.ApiStructs
{
    /// <summary>
    /// Client parameters
    /// </summary>
    [JsonObject]
    internal class ClientParams : IEquatable<ClientParams>
    {
        [JsonProperty("maxIds", NullValueHandling = NullValueHandling.Ignore)]
        public int m_maxIds;
        [JsonProperty("numScrollbarIds", NullValueHandling = NullValueHandling.Ignore)]
        public int m_numScrollbarIds;
        [JsonProperty("taDatasets", NullValueHandling = NullValueHandling.Ignore)]
        public List<string> m_taDatasets;
        [JsonProperty("taUrlParam", NullValueHandling = NullValueHandling.Ignore)]
        public string m_taUrlParam;

        /// <summary>
        /// An exact runtime type match is required before delegating, so a subclass instance never
        /// equals a base instance even with identical fields.
        /// </summary>
        public override bool Equals(object other)
        {
            if (other == null)
            {
                return false;
            }
            if (GetType() != other.GetType())
            {
                return false;
            }
            if (ReferenceEquals(this, other))
            {
                return true;
            }
            return Equals(other as ClientParams);
        }

        public bool Equals(ClientParams other)
        {
            if (other == null)
            {
                return false;
            }
            if (ReferenceEquals(this, other))
            {
                return true;
            }
            // Lists match when they are the same reference, including both null, or when both are
            // non-null with the same elements in the same order; a null list and an empty list are
            // unequal.
            bool datasetsEqual = m_taDatasets == other.m_taDatasets ||
                                 (m_taDatasets != null && other.m_taDatasets != null && m_taDatasets.SequenceEqual(other.m_taDatasets));
            return m_maxIds == other.m_maxIds && m_numScrollbarIds == other.m_numScrollbarIds && datasetsEqual && m_taUrlParam == other.m_taUrlParam;
        }

        public override int GetHashCode()
        {
            // The two int fields are left out of the hash, which is consistent because equal
            // objects still produce equal hashes; e.g. a null URL parameter with datasets ["a"]
            // gives 0 * 31 + "a".GetHashCode().
            int hash = m_taUrlParam != null ? m_taUrlParam.GetHashCode() : 0;
            if (m_taDatasets != null)
            {
                foreach (string dataset in m_taDatasets)
                {
                    hash = hash * 31 + (dataset != null ? dataset.GetHashCode() : 0);
                }
            }
            return hash;
        }
    }

    /// <summary>
    /// Wrapper over other structs
    /// </summary>
    internal class StructMethods
    {
        // ClientParams
        public static void UnpackClientParams(string packedParams, out ClientParams clientParams)
        {
            // JSON keys that are absent leave their fields at defaults, 0 for the ints and null
            // for the list and string.
            clientParams = JsonConvert.DeserializeObject<ClientParams>(packedParams);
        }
    }
}
