// Stands in for Office (Office): a built-in or custom property of a document, and the class behind it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    [ComImport, Guid("34F3A35C-F9D8-4DA4-AAC4-C4B243D8FF7C")]
    public interface DocumentProperty
    {
        string Name { get; set; }
        dynamic Value { get; set; }
        MsoDocProperties Type { get; set; }

        /// <summary>The stand-in's properties hold their own values; none is linked to content.</summary>
        bool LinkToContent { get; }

        string LinkSource { get; }
        void Delete();
    }

    public class DocumentPropertyClass : DocumentProperty
    {
        private readonly DocumentPropertiesClass _owner;

        internal DocumentPropertyClass(DocumentPropertiesClass owner, string name, MsoDocProperties type, object value)
        {
            _owner = owner;
            Name = name;
            Type = type;
            Value = value;
        }

        private object _value;

        public string Name { get; set; }

        /// <summary>Office stores a property's value as its type: setting converts the value as Office does.</summary>
        public dynamic Value
        {
            get => _value;
            set => _value = Convert(value, Type);
        }

        public MsoDocProperties Type { get; set; }
        public bool LinkToContent => false;
        public string LinkSource => "";

        public void Delete() => _owner.List.Remove(this);

        private static object Convert(object value, MsoDocProperties type)
        {
            if (value == null)
            {
                return null;
            }

            var culture = System.Globalization.CultureInfo.InvariantCulture;
            switch (type)
            {
                case MsoDocProperties.msoPropertyTypeNumber:
                    return System.Convert.ToInt32(value, culture);
                case MsoDocProperties.msoPropertyTypeBoolean:
                    return System.Convert.ToBoolean(value, culture);
                case MsoDocProperties.msoPropertyTypeDate:
                    return System.Convert.ToDateTime(value, culture);
                case MsoDocProperties.msoPropertyTypeFloat:
                    return System.Convert.ToDouble(value, culture);
                default:
                    return System.Convert.ToString(value, culture);
            }
        }
    }
}
