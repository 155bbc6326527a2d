using System.Xml;
using System.Xml.Serialization;
using System.Xml.Schema;
using System.Collections.Generic;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    /// Used for serializing to xml because of their lack of proper support for dictionary objects
    /// </summary>
    [XmlRoot("Dictionary")]
    public class SerializableDictionary<TKey, TValue> : IXmlSerializable
    {
        public XmlSchema GetSchema()
        {
            return null;
        }

        /// <summary>
        /// Expects Dictionary/Entry/Key/Value elements as written by WriteXml. A duplicate key
        /// makes Add throw ArgumentException.
        /// </summary>
        public void ReadXml(XmlReader reader)
        {
            Contract.Requires(reader != null);

            //create serializers
            XmlSerializer keySerializer = new XmlSerializer(typeof(TKey));
            XmlSerializer valueSerializer = new XmlSerializer(typeof(TValue));

            //check if there are any elements to read
            bool wasEmpty = reader.IsEmptyElement;
            // Read is called before the return so the empty element is still consumed and the
            // reader stays positioned past it.
            reader.Read();

            //return if there is none
            if (wasEmpty)
                return;

            //read through all of the elements
            while (reader.NodeType != XmlNodeType.EndElement)
            {
                //start reading entry with its key and value
                reader.ReadStartElement("Entry");

                //get the key
                reader.ReadStartElement("Key");
                TKey key = (TKey)keySerializer.Deserialize(reader);
                reader.ReadEndElement();

                //get the value
                reader.ReadStartElement("Value");
                TValue value = (TValue)valueSerializer.Deserialize(reader);
                reader.ReadEndElement();

                dictionary.Add(key, value);

                reader.ReadEndElement(); //eat entry
                // Skips whitespace so the EndElement check sees the next real node.
                reader.MoveToContent();
            }

            //finished reading
            reader.ReadEndElement();
        }

        public void WriteXml(XmlWriter writer)
        {
            Contract.Requires(writer != null);

            //create serializers
            XmlSerializer keySerializer = new XmlSerializer(typeof(TKey));
            XmlSerializer valueSerializer = new XmlSerializer(typeof(TValue));

            //write a new element for each key value pair
            foreach (TKey key in dictionary.Keys)
            {
                //start entry tag
                writer.WriteStartElement("Entry");

                //get the key
                writer.WriteStartElement("Key");
                keySerializer.Serialize(writer, key);
                writer.WriteEndElement();

                //get the value
                writer.WriteStartElement("Value");
                TValue value = dictionary[key];
                valueSerializer.Serialize(writer, value);
                writer.WriteEndElement();

                //end entry tag
                writer.WriteEndElement();
            }
        }

        /// <summary>
        /// Returns a dictionary with the proper functionality that this object wraps
        /// </summary>
        /// <returns>A dictionary</returns>
        public Dictionary<TKey, TValue> ToDictionary()
        {
            // Returns the live dictionary, not a copy.
            return dictionary;
        }

        /// <summary>
        /// The core functionality
        /// </summary>
        public Dictionary<TKey, TValue> dictionary = new Dictionary<TKey, TValue>();
    }
}
