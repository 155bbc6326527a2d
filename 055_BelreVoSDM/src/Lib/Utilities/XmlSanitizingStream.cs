using System.IO;
using System.Linq;
using System.Xml;

namespace BelreVo.SDM.Lib.Utilities
{
    /// <summary>
    /// Reads an XML string without the characters XML does not allow (control characters that
    /// the table finder can copy from a PDF's text), so the serializer does not stop on them.
    /// </summary>
    public class XmlSanitizingStream : StringReader
    {
        public XmlSanitizingStream(string xml)
            : base(new string((xml ?? string.Empty).Where(XmlConvert.IsXmlChar).ToArray()))
        {
        }
    }
}
