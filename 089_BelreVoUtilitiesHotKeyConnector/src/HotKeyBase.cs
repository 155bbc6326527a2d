/*
 * Gives each hot-key model a common XML shape. The subclass's own public fields are
 * XML-serialized, nested inside the Data element the subclass builds, and wrapped in the
 * subclass's parent tag. Subclasses supply only those two pieces.
 */
using System;
using System.IO;
using System.Xml;
using System.Xml.Linq;
using System.Xml.Serialization;
using BelreVo.Platform.Xml;

namespace BelreVo.Utilities.HotKeyConnector
{
    /// <summary>
    /// Base type from which all other HotKey types should inherit.
    /// </summary>
    public abstract class HotKeyBase
    {
        protected abstract XElement GetDataXElement();
        protected abstract string GetParentTag();
        private XElement GetBaseXElement()
        {
            using( var memoryStream = new MemoryStream() )
            {
                // Uses the runtime type, so the element holds the concrete subclass's serialized
                // fields.
                var serializer = SerializerFactory.GetSerializer( GetType() );

                var nameSpaces = new XmlSerializerNamespaces();
                // Mapping the empty prefix to the empty namespace keeps the serializer's xmlns
                // declarations out of the output.
                nameSpaces.Add( string.Empty, string.Empty );

                serializer.Serialize( memoryStream, this, nameSpaces );
                // The stream must be rewound, or the reader would start at the end and find no
                // content.
                memoryStream.Position = 0;

                using( var reader = XmlReader.Create( memoryStream ) )
                {
                    return XElement.Load( reader );
                }
            }
        }

        /// <summary>
        /// For HotKeys the result is HotKeyCustom containing Data, which contains the serialized
        /// HotKeys element.
        /// </summary>
        public XElement GetXElement()
        {
            try
            {
                var xml = GetBaseXElement();
                var data = GetDataXElement();

                data.Add( xml );

                var root = new XElement( GetParentTag() );
                root.Add( data );

                return root;
            }
            catch( Exception )
            {
                // Any failure yields null instead of an exception.
                return null;
            }
        }
    }
}
