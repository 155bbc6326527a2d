/*
 * Deserializes JSON so that untyped numbers come out as int and decimal instead of Json.NET's
 * default long and double.
 */
using Newtonsoft.Json;
using System;
using System.IO;

namespace BelreVo.TaskPane.FuelService
{
    class IntDecimalJsonTextReader : JsonTextReader
    {
        public IntDecimalJsonTextReader(string s) : base(new StringReader(s)) { }

        public override bool Read()
        {
            if (!base.Read())
                return false;
            var val = Value;
            // Convert.ChangeType to int throws OverflowException for integers outside the int
            // range, e.g. 3000000000.
            if (val is long)
                val = Convert.ChangeType(val, typeof(int));
            if (val is double)
                val = Convert.ChangeType(val, typeof(decimal));
            // Compares references: only a freshly converted box differs, so unchanged tokens are
            // left as they are.
            if (val != Value)
                SetToken(TokenType, val, false);
            return true;
        }
    }

    public class IntDecimalJsonConvert
    {
        public static T DeserializeObject<T>(string json)
        {
            // Uses a default serializer, so the reader's number conversion is the only difference
            // from plain Json.NET.
            var serializer = new JsonSerializer();
            return serializer.Deserialize<T>(new IntDecimalJsonTextReader(json));
        }
    }
}
