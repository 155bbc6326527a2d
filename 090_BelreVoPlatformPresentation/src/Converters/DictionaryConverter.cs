/*
 * Maps string keys to string values for bindings: entries declared as XAML content fill Entries,
 * and the first Convert copies them once into Dictionary, after which lookups return the mapped
 * value or an error text instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Windows.Data;
using System.Windows.Markup;

namespace BelreVo.Platform.Presentation.Converters
{
    [ContentProperty("Entries")]
    internal class DictionaryConverter : IValueConverter
    {
        /// <summary>
        /// Set after the first successful copy, so entries added to Entries later are never copied
        /// into Dictionary.
        /// </summary>
        bool EntriesProcessed;

        /// <summary>
        /// Gets the actual dictionary the converter uses.
        /// </summary>
        public Dictionary<string,string> Dictionary { get; private set; }

        public DictionaryConverter()
        {
            Dictionary = new Dictionary<string,string>();
            Entries = new DictionaryConverterEntryCollection();
        }

        public DictionaryConverterEntryCollection Entries { get; private set; }

        /// <summary>
        /// Later entries overwrite earlier ones with the same From, e.g. two entries for "A"
        /// mapping to "1" then "2" leave "A" mapped to "2"; a null MapTo is stored as is.
        /// </summary>
        void CollectionToDictionary()
        {
            if (Entries == null)
            {
                return;
            }

            foreach (var entry in Entries)
            {
                // A null From throws on the first Convert, before any lookup; entries copied
                // before it stay in Dictionary and EntriesProcessed stays false, so the next
                // Convert tries again.
                if (entry.From == null)
                {
                    throw new InvalidOperationException("Cannot determine Key for entry in dictionary collection. try setting the From property");
                }

                if(Dictionary.ContainsKey(entry.From))
                {
                    Dictionary[entry.From] = entry.MapTo;
                }
                else
                {
                    Dictionary.Add(entry.From, entry.MapTo);
                }
            }
        }

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (!EntriesProcessed)
            {
                CollectionToDictionary();
                EntriesProcessed = true;
            }

            // Non-string values, like null, get this error text rather than an exception.
            var stringKey = value as string;
            if (stringKey == null)
            {
                return "[error] key is null";
            }

            if (Dictionary.ContainsKey(stringKey) == false)
            {
                return string.Format("[error] key [\"{0}\"] does not exist in Dictionary", stringKey);
            }

            return Dictionary[stringKey];
        }


        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new InvalidOperationException("Cannot convert value back to a key because there could be multiple keys with the specific value. Don't use this converter with TwoWay or OneWayToSource bindings.");
        }
    }

    internal class DictionaryConverterEntry
    {
        public string From { get; set; }
        public string MapTo { get; set; }
    }

    internal class DictionaryConverterEntryCollection : Collection<DictionaryConverterEntry>
    {}
}
