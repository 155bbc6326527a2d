using System;
using System.Collections.Generic;
using Newtonsoft.Json;

namespace BelreVo.Office.Productivity.Core.Clients.PitchFlair.Models
{
    public abstract class ShapeData
    {
        /// <summary>
        /// A dictionary which holds the properties of a shape.
        /// The shape properties were not modelled as fields in order to enable easily
        /// adding properties in the future without needing to change code.
        /// </summary>
        public Dictionary<string, string> Props { get; } = new Dictionary<string, string>();

        /// <summary>
        /// Returns a JSON string from the shape data dictionary object.
        /// </summary>
        public string ToJson()
        {
            return JsonConvert.SerializeObject(this.Props);
        }

        /// <summary>
        /// Helper method for adding a property to the shape Props dictionary.
        /// </summary>
        private void AddInfo(string propName, string value)
        {
            // Dictionary.Add throws on a duplicate name, so each property may be added only once
            // per shape.
            this.Props.Add(propName, value);
        }

        /// <summary>
        /// Helper method to fetch any type of PPT/Word object and add it to the shape Props dictionary.
        /// </summary>
        protected void SafeAddProp(string propName, Func<object> getter)
        {
            string propValue = null;
            try
            {
                propValue = getter().ToString();
            }
            catch (Exception)
            {
            }
            this.AddInfo(propName, propValue);
        }
    }
}
