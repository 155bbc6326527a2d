/*
 * An XML-serializable container for one page's content: a string value, a data string, a font list
 * and a word list, with element names set by the attributes. Its defaults of "*", "0" and two
 * empty lists mean a freshly built instance still writes every element.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace BelreVo.SDM.WPF.Model.General
{
    /// <summary>
    ///     A structure that contains the serialized content of a page: its text, data, fonts and words.
    /// </summary>
    [XmlRoot("WORD", Namespace = "", IsNullable = false)]
    public class SdmPdfPageContent
    {
        private string _stringValue = "*";
        [XmlElement("str")]
        public string StringValue
        {
            get => _stringValue;
            set => _stringValue = value;
        }

        private string _data = "0";

        [XmlElement("data")]
        public string Data
        {
            get => _data;
            set => _data = value;
        }

        /// <summary>
        /// The item element name DFontInfo is the same as the XmlRoot name declared on SdmPdfFont.
        /// </summary>
        private List<SdmPdfFont> _fonts = new List<SdmPdfFont>();

        [XmlArray("DFINFOS")]
        [XmlArrayItem("DFontInfo", typeof(SdmPdfFont))]
        public List<SdmPdfFont> Fonts
        {
            get => _fonts;
            set => _fonts = value;
        }

        private List<SdmPdfWord> _words = new List<SdmPdfWord>();

        [XmlArray("DPINFOS")]
        [XmlArrayItem("DIdx", typeof(SdmPdfWord))]
        public List<SdmPdfWord> Words
        {
            get => _words;
            set => _words = value;
        }
    }
}
