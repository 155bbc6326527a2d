/*
 * Converts objects to and from XML strings, files, XDocument and XElement. Serializers come from
 * SerializerFactory, except in FromXElement, which builds its own. Failures are swallowed: readers
 * return an empty string or default(T) after logging, and writers return an empty string, null or
 * nothing.
 */
using System;
using System.IO;
using System.Xml;
using System.Xml.Linq;
using System.Xml.Serialization;
using EvtaTra.Utilities;

namespace DMUtilities
{
    public static class XmlHelper
    {
        public static string ReadFileToString(string filePath)
        {
            try
            {
                // A null or empty path throws into the catch below, so it is logged and yields an
                // empty string like any read error.
                if (string.IsNullOrEmpty(filePath))
                {
                    throw new ArgumentNullException();
                }

                using (StreamReader sr = new StreamReader(filePath))
                {
                    return sr.ReadToEnd();
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }

            return string.Empty;
        }

        public static T LoadFromXml<T>(this string xmlString)
        {
            try
            {
                var sr = new StringReader(xmlString);
                // Empty input, which ReadFileToString returns on failure, fails to deserialize and
                // lands in the catch, giving default(T), which is null for reference types.
                return (T)SerializerFactory.GetSerializer(typeof(T)).Deserialize(sr);
            }
            catch (Exception ex)
            {
                var message = $"Failed to load {typeof(T).Name} from XML file";
                Logger.LogError(message, ex);
            }

            return default(T);
        }

        public static T GetXmlFileInfo<T>(string filePath)
        {
            return LoadFromXml<T>(ReadFileToString(filePath));
        }

        public static string ToXmlString<T>(this T target)
        {
            try
            {
                using (StringWriter stringWriter = new StringWriter())
                {
                    // The serializer is chosen by the runtime type, so a derived object passed as
                    // its base type keeps its own members. A null target fails here and returns an
                    // empty string.
                    SerializerFactory.GetSerializer(target.GetType()).Serialize(stringWriter, target);

                    return stringWriter.ToString();
                }
            }
            catch (Exception ex)
            {
                // Unlike the other methods, this failure is logged at debug level.
                Logger.LogDebug(message: $"Failed to serialize {typeof(T).Name} to XML", ex: ex);
            }

            return "";
        }

        public static void ToXmlFile<T>(this T target, string path)
        {
            try
            {
                // FileMode.Create replaces any existing file at path.
                using (var fileOutput = new FileStream(path, FileMode.Create))
                {
                    using (var xmlWriter = new StreamWriter(fileOutput))
                    {
                        SerializerFactory.GetSerializer(target.GetType()).Serialize(xmlWriter, target);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.LogError("Failed to serialize object to XML file", ex);
            }
        }

        public static XDocument ToXmlDocument<T>(this T target)
        {
            XDocument document = new XDocument();

            try
            {
                using (XmlWriter writer = document.CreateWriter())
                {
                    // The empty namespace set stops the serializer from adding its default
                    // namespace declarations to the root element.
                    SerializerFactory.GetSerializer(target.GetType()).Serialize(writer, target, EmptyXmlNameSpace);
                }
            }
            catch (Exception)
            {
                // Failures here return null without logging.
                return null;
            }

            return document;
        }

        public static XElement ToXElement<T>(this T target)
        {
            var document = target.ToXmlDocument();

            return document.Root;
        }

        public static T FromXElement<T>(XElement xElement) where T : class
        {
            try
            {
                // A new serializer is built on each call rather than taken from SerializerFactory.
                var serializer = new XmlSerializer(typeof(T));
                return (T)serializer.Deserialize(xElement.CreateReader());
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }

            return default(T);
        }

        private static XmlSerializerNamespaces EmptyXmlNameSpace
        {
            get
            {
                // A fresh instance is built on every access.
                var namespaces = new XmlSerializerNamespaces();
                namespaces.Add("", "");

                return namespaces;
            }
        }
    }
}
