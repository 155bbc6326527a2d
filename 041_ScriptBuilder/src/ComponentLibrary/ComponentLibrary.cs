/*
 * Supplies the component library as XML from one of two sources and parses it into ComponentInfo
 * objects. ComponentLibraryXml.GetComponents asks a subclass for an XmlReader and hands it to
 * DomXmlParser, which closes the reader when it is done. ComponentLibraryLocal opens a file, and
 * ComponentLibraryOnline fetches the XML text through a service call.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using ScriptBuilder.ComponentLibrary.XmlParser;

namespace ScriptBuilder.ComponentLibrary
{
    internal class ComponentLibraryException : Exception
    {
        public ComponentLibraryException()
        {
        }
        public ComponentLibraryException(string message)
            : base(message)
        {
        }

        public ComponentLibraryException(string message, Exception innerException)
            : base(message, innerException)
        {
        }
    }

    public class ComponentLibraryLocal : ComponentLibraryXml
    {
        private readonly string _filePath;

        public ComponentLibraryLocal(string filePath)
        {
            _filePath = filePath;
        }

        protected sealed override XmlReader GetComponentLibraryXml()
        {
            var reader = new XmlTextReader(File.OpenText(_filePath));
            // A null resolver stops the reader from fetching external resources, such as DTDs,
            // that the XML refers to.
            reader.XmlResolver = null;
            return reader;
        }
    }

    public class ComponentLibraryOnline : ComponentLibraryXml
    {
        protected sealed override XmlReader GetComponentLibraryXml()
        {
            var complibFile = "";
            // A failed service call makes GetComponents throw ComponentLibraryException instead of
            // parsing an empty string.
            if(!ServiceCalls.ServiceCall("COMP_LIB_FILE", out complibFile))
                throw new ComponentLibraryException("There is an error retrieving the component library XML");
            var reader = new XmlTextReader(new StringReader(complibFile));
            reader.XmlResolver = null;
            return reader;
        }
    }

    public abstract class ComponentLibraryXml : IComponentLibrary
    {
        protected abstract XmlReader GetComponentLibraryXml();

        public System.Collections.Generic.ICollection<ComponentInfo> GetComponents()
        {
            // Each call reads and parses the source again; nothing is cached.
            return new ScriptBuilder.ComponentLibrary.XmlParser.DomXmlParser().Parse(GetComponentLibraryXml());
        }
    }
}
