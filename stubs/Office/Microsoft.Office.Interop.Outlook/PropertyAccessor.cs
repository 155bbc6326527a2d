// Stands in for Office (Outlook): the MAPI properties of an item, folder, store, attachment or recipient by
// schema name, and the class behind them. A property never set is unknown, as in Outlook.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    [ComImport, Guid("4A2E8C71-5B39-4D06-A1F7-0C9E3B6D2A85")]
    public interface PropertyAccessor
    {
        dynamic GetProperty(string SchemaName);
        void SetProperty(string SchemaName, object Value);

        /// <summary>The values of the properties named in an array, in its order; an unknown one gives its error.</summary>
        dynamic GetProperties(object SchemaNames);
    }

    public class PropertyAccessorClass : PropertyAccessor
    {
        private readonly Dictionary<string, object> _values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        public dynamic GetProperty(string SchemaName)
        {
            if (!_values.TryGetValue(SchemaName, out object value))
                throw new COMException("The property \"" + SchemaName + "\" is unknown or cannot be found.", unchecked((int)0x8004010F));
            return value;
        }

        public void SetProperty(string SchemaName, object Value)
        {
            _values[SchemaName] = Value;
        }

        public dynamic GetProperties(object SchemaNames)
        {
            var names = (Array)SchemaNames;
            var values = new object[names.Length];
            int i = 0;
            foreach (var name in names)
            {
                object value;
                values[i++] = _values.TryGetValue(Convert.ToString(name), out value) ? value : (object)new ErrorWrapper(unchecked((int)0x8004010F));
            }
            return values;
        }
    }
}
