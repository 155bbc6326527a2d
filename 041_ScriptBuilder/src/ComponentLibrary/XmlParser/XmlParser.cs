using System;
using System.Collections.Generic;
using System.Xml;

namespace ScriptBuilder.ComponentLibrary.XmlParser
{
    /// <summary>
    /// This class implements an XmlParser and then we will be able to use as a default one.
    /// This parser use the Microsoft DOM parser to analyze the xml, is more memory intensive
    /// as we are loading the whole XML document to memory in a tree like structure.
    /// An alternative to this parser will be a SAX parser, this parser won't load
    /// the file to memory, rather than that, it will have a reference to the file and
    /// it will worry about loading and analyze small portions of the file all the time
    /// (this is more CPU intensive).
    /// </summary>
    public class DomXmlParser : IXmlParser
    {
        /// <summary>
        /// Parse the component library XML
        /// </summary>
        /// 
        /// <param name="xmlReader">XML component library input stream</param>
        /// 
        /// <returns>An array of Component objects present in the XML
        /// component library</returns>
        public ICollection<ComponentInfo> Parse(XmlReader xmlReader)
        {
            XmlDocument document = new XmlDocument();

            try
            {
                document.Load(xmlReader);
            }
            finally
            {
                xmlReader.Close();
            }

            XmlNodeList allComponents = document.GetElementsByTagName(Tags.COMPONENT);
            ICollection<ComponentInfo> components = new List<ComponentInfo>();

            foreach (XmlNode component in allComponents)
            {
                var compNameNode = component[Tags.NAME];
                var compTypeNode = component[Tags.TYPE];

                if ((compNameNode == null) || (compTypeNode == null))
                {
                    System.Diagnostics.Trace.TraceWarning("Invalid component (Name: " + compNameNode +
                        "; Type: " + compTypeNode + ")");

                    continue;
                }

                var currentComponent = new ComponentInfo(compNameNode.InnerText, compTypeNode.InnerText);
                var properties = component[Tags.PROPERTIES];

                if (properties != null)
                {
                    foreach (XmlNode property in properties.ChildNodes)
                    {
                        if(property.NodeType != XmlNodeType.Comment)
                            currentComponent.Properties.Add(property.Name, property.InnerText);
                    }
                }

                components.Add(currentComponent);
            }
            return components;
        }
    }

    /// <summary>
    /// Define the constant for the component library XML tags
    /// </summary>
    public sealed class Tags
    {
        public const string COMPONENT = "ComponentLibraryInfo";
        public const string NAME = "Name";
        public const string TYPE = "Type";
        public const string PROPERTIES = "Args";

        /// <summary>
        /// Hide default constructor
        /// </summary>
        private Tags()
        {
        }
    }
}
