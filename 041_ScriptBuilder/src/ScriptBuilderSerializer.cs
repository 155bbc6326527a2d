/*
 * Converts between a Script and its JSON text with Json.NET; deserialization records errors
 * instead of throwing them.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;

namespace ScriptBuilder
{
    class ScriptBuilderSerializer
    {
        List<String> errors;

        public ScriptBuilderSerializer()
        {
            errors = new List<string>();
        }

        public Script Deserialize(string sbScript)
        {
            Script s = JsonConvert.DeserializeObject<Script>(sbScript,
                new JsonSerializerSettings
                {
                    Error = delegate(object errsender, Newtonsoft.Json.Serialization.ErrorEventArgs args)
                {
                    // Each error message is kept and marked handled, so parsing continues past bad
                    // values. The messages pile up across calls on the same instance.
                    errors.Add(args.ErrorContext.Error.Message);
                    args.ErrorContext.Handled = true;
                }
                });
            return s;
        }

        public string Serialize(Script s)
        {
            return JsonConvert.SerializeObject(s);
        }

    }
}
