namespace BelreVo.Platform.Presentation.Typeahead
{
    using System.Collections.Generic;
    using System.Linq;
    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;

    /// <summary>
    /// Turns the search reply into typed entries, grouped by category key and then emitted in
    /// requested order.
    /// </summary>
    internal class ParseJSONData
    {
        static readonly log4net.ILog Log = log4net.LogManager.GetLogger(typeof(ParseJSONData));

        private IDWidgetTypeaheadDataSetItemCreator creator = new IDWidgetTypeaheadDataSetItemCreator();

        public List<TypeaheadDataSetItem> Parse(string jsonData, string parameters)
        {
            // Need to split multi-selection parameters
            string[] parametersSplit = parameters.Split(new string[] { "," }, System.StringSplitOptions.RemoveEmptyEntries);
            // To hold all results requested.  Results are added here in order of the request, not the response from the server
            List<TypeaheadDataSetItem> items = new List<TypeaheadDataSetItem>();
            // The Json .NET library can only Deserialize into objects that are already defined
            // New object types would need to be created to Deserialize this chained dictionary query into,
            // so Parse it manually
            JObject responseJObj = null;
            // Malformed JSON returns an empty list rather than throwing into the binding.
            try
            {
                responseJObj = JObject.Parse(jsonData);
            }
            catch (System.Exception)
            {
                return items;
            }

            //This Deserializes the similar (yet altered) JSON, simply checking Keys in the Dictionary
            Dictionary<string, object> responseObj = JsonConvert.DeserializeObject<Dictionary<string, object>>(jsonData);

            // Hold all results recieved from the server label by type
            Dictionary<string, List<TypeaheadDataSetItem>> results = new Dictionary<string, List<TypeaheadDataSetItem>>();
            // rows for the results categories are found in the "rows" node of the response JSON
            try
            {
                // Every top-level key must hold an object with a "rows" array; a key without one
                // fails here.
                foreach (string key in responseObj.Keys)
                {
                    if (!results.ContainsKey(key))
                    {
                        results[key] = new List<TypeaheadDataSetItem>();
                    }

                    // Each row is handed to the creator with its category key, so the key decides
                    // the entry type.
                    foreach (var row in responseJObj[key]["rows"])
                    {
                        JObject item = row as JObject;
                        TypeaheadDataSetItem TypeaheadItem = null;
                        TypeaheadItem = creator.Create(key, item);
                        results[key].Add(TypeaheadItem);
                    }
                }
            }
            catch (System.InvalidCastException e)
            {
                // A cast failure drops every category, not just the bad one, and the caller gets
                // an empty list.
                Log.Error("Failed to interpret the results of the json recieved by tas service. This will cause typeahead to not display.", e);
                return items;
            }

            // Now that everything is organized nicely by type, pull results that have been requested in the requested order
            foreach (string paramType in parametersSplit)
            {
                // Requested categories absent from the reply are skipped; a category named twice
                // in the request is added twice.
                if (results.Keys.Contains(paramType))
                {
                    items.AddRange(results[paramType]);
                }
            }

            return items;
        }
    }
}
