/*
 * Serves as the base for every wrapper in this library and holds the XML-serializable element that
 * the wrapper's properties read and write. Clone makes an independent copy by serializing the
 * element to text and deserializing it into a new instance of the same wrapper type. ToXml
 * serializes the element into an XmlDocument.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.IO;
using System.Linq;
using System.Xml;

using BelreVo.Platform.Xml;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
    public class IcsObject<TXml> : ICloneable
    {
        /// <summary>
        /// Only this class can replace the element. Subclasses and same-assembly code can read it,
        /// which is how one wrapper stores another wrapper's element inside its own.
        /// </summary>
        protected internal TXml XmlElement { get; private set; }

        protected IcsObject(TXml xmlElement)
        {
            this.XmlElement = xmlElement;
        }

        protected static TXml[] Unwrap<S>(IEnumerable<S> s)
            where S : IcsObject<TXml>
        {
            // A null sequence gives null, not an empty array.
            if (s == null)
            {
                return null;
            }

            return s.Select(v => v.XmlElement).ToArray();
        }

        #region ICloneable Members

        object ICloneable.Clone()
        {
            Contract.Ensures(Contract.Result<object>() != null);
            return this.Clone();
        }

        #endregion

        public IcsObject<TXml> Clone()
        {
            // This needs a public parameterless constructor on the runtime type; without one,
            // GetConstructor returns null and the Invoke call throws. That constructor first
            // builds an empty element, which is then replaced by the copy.
            var result = this.GetType().GetConstructor(Type.EmptyTypes).Invoke(null) as IcsObject<TXml>;
            var serializer = SerializerFactory.GetSerializer(typeof(TXml));
            using (var writer = new StringWriter())
            {
                serializer.Serialize(writer, this.XmlElement);

                using (var reader = new StringReader(writer.ToString()))
                {
                    // Deserializing from text builds new objects, so the copy shares no element
                    // objects with the original.
                    var xmlElement = (TXml)serializer.Deserialize(reader);
                    result.XmlElement = xmlElement;
                    return result;
                }
            }
        }

        public XmlDocument ToXml()
        {
            var serializer = SerializerFactory.GetSerializer(typeof(TXml));
            using (var writer = new StringWriter())
            {
                serializer.Serialize(writer, this.XmlElement);

                var doc = new XmlDocument();
                // The serialized text is loaded into a new document, so later edits to the
                // document do not touch this wrapper's element.
                doc.LoadXml(writer.ToString());

                return doc;
            }
        }
    }
}
