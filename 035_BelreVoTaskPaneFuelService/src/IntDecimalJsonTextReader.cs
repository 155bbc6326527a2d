using Newtonsoft.Json;
using System;
using System.IO;

namespace BelreVo.TaskPane.FuelService
{
    /// <summary>
    /// JSON reader that yields int instead of long and decimal instead of double for numeric
    /// tokens.
    /// </summary>
    class IntDecimalJsonTextReader : JsonTextReader
    {
        public IntDecimalJsonTextReader(string s) : base(new StringReader(s)) { }

        protected override void SetToken(JsonToken newToken, object value)
        {
            var val = value;
            // Convert.ChangeType throws OverflowException for a value outside the int range, such
            // as 3000000000, so such JSON cannot be read through this reader.
            if (val is long)
                val = Convert.ChangeType(val, typeof(int));
            // Doubles become decimal, so 0.1 reads as exactly 0.1m; values beyond the decimal
            // range throw.
            if (val is double)
                val = Convert.ChangeType(val, typeof(decimal));
            base.SetToken(newToken, val);
        }
    }

    public class IntDecimalJsonConvert
    {
        public static T DeserializeObject<T>(string json)
        {
            var serializer = new JsonSerializer();
            return serializer.Deserialize<T>(new IntDecimalJsonTextReader(json));
        }
    }
}
