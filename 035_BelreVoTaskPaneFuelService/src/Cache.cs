/*
 * Keeps string results in memory, keyed by a service name and an input, each with an absolute
 * expiry time. Write builds the key, rejects empty keys, empty data and entries already expired,
 * then overwrites any earlier entry for that key. Read returns data only while it is unexpired and
 * evicts an expired entry it finds. Expired entries are removed only when Read meets them, or by
 * Remove or Clear; nothing sweeps them in the background.
 */
using System;
using System.Collections.Generic;
using BelreVo.TaskPane.FuelService;

namespace BelreVo.TaskPane.FuelService
{
    public class Cache
    {
        /// <summary>
        /// Pairs cached text with the local time at which it stops being valid.
        /// </summary>
        public class DataItem
        {
            public DataItem(string data, DateTime expiry)
            {
                Data = data;
                Expiry = expiry;
            }

            /// <summary>
            /// The parameterless form gives empty data that never expires, since DateTime.MaxValue
            /// can't be reached.
            /// </summary>
            public DataItem() : this("", DateTime.MaxValue)
            {
            }

            public bool IsExpired()
            {
                // Uses local time, and an entry counts as expired at the exact expiry instant
                // because the comparison includes equality.
                return DateTime.Now.CompareTo(Expiry) >= 0;
            }

            public string Data { get; set; }
            public DateTime Expiry { get; set; }
        }

        private const string CacheKeyDelimeter = "~^$$^~";

        public Cache()
        {
            Storage = new Dictionary<string, DataItem>();
        }

        public bool Write(string service, string input, string data, DateTime expiry)
        {
            string key = GenerateKey(service, input);
            if (string.IsNullOrEmpty(key))
            {
                FuelServiceLogger.Error("Invalid key : Service info = " + service);
                return false;
            }
            if (string.IsNullOrEmpty(data))
            {
                FuelServiceLogger.Error("Invalid data : Service info = " + service);
                return false;
            }
            var dataItem = new DataItem(data, expiry);
            if (dataItem.IsExpired())
            {
                FuelServiceLogger.Error("Attempted to cache expired data.");
                return false;
            }
            Storage[key] = dataItem;
            return true;
        }

        public bool Write(string service, string input, string data, TimeSpan span)
        {
            return Write(service, input, data, DateTime.Now.Add(span));
        }

        public bool Write(string service, string input, string data, int hoursValid)
        {
            // A zero or negative hour count gives an expiry at or before the moment IsExpired
            // checks it, so the write is refused and false is returned.
            return Write(service, input, data, DateTime.Now.AddHours(hoursValid));
        }

        public bool Read(string service, string input, out string data)
        {
            data = string.Empty;
            string key = GenerateKey(service, input);
            if (string.IsNullOrEmpty(key))
            {
                FuelServiceLogger.Error("Invalid key");
                return false;
            }

            DataItem dataItem;

            if (!Storage.TryGetValue(key, out dataItem))
            {
                return false;
            }

            if (dataItem.IsExpired())
            {
                Storage.Remove(key);
                return false;
            }

            data = dataItem.Data;
            return true;
        }

        public bool Remove(string service, string input)
        {
            return Storage.Remove(GenerateKey(service, input));
        }

        public void Clear()
        {
            Storage.Clear();
        }

        /// <summary>
        /// Public and settable, so callers can read or replace the backing dictionary directly,
        /// without the expiry checks of Read and Write.
        /// </summary>
        public Dictionary<string, DataItem> Storage { get; set; }

        private static string GenerateKey(string service, string input)
        {
            // Joins the two parts with the delimiter, e.g. service "Q" and input "x" give
            // "Q~^$$^~x". A null or empty part yields an empty key, which Write and Read reject
            // and Remove never finds.
            return (string.IsNullOrEmpty(service) || string.IsNullOrEmpty(input)) ? string.Empty : string.Format("{0}{1}{2}", service, CacheKeyDelimeter, input);
        }
    }
}
