/*
 * An XML-serializable record of one item found on a page: its rectangle, zero- and one-based page
 * numbers, found text and optional word and character ranges. The ranges and Wo default to -1, and
 * that value is what gets serialized when they are never set.
 */
using System.Xml.Serialization;

namespace BelreVo.SDM.WPF.Model.General
{
    /// <summary>
    ///     Location, page and text of an item found on a PDF page.
    /// </summary>
    [XmlRoot("DIdx")]
    public class SdmPdfPageDimensionInfo
    {
        /// <summary>
        /// XmlSerializer needs a public parameterless constructor to build instances while reading.
        /// </summary>
        public SdmPdfPageDimensionInfo()
        {
        }

        public SdmPdfPageDimensionInfo(SdmPdfRect rect, string description, int pageIndex)
        {
            Dimension = rect;
            Description = description;
            PageIndex = pageIndex;
            // PageNumber is the one-based form of the index, so index 0 gives page 1. It is set
            // only here, so setting PageIndex later or deserializing does not change it.
            PageNumber = PageIndex + 1;
        }

        [XmlAttribute("r")]
        public int Rotation { get; set; }

        /// <summary>
        /// -1 is the default for the word and character ranges when they are not set.
        /// </summary>
        private int _wordStartIndex = -1;

        [XmlAttribute("ws")]
        public int WordStartIndex
        {
            get => _wordStartIndex;
            set => _wordStartIndex = value;
        }

        private int _wordEndIndex = -1;

        [XmlAttribute("we")]
        public int WordEndIndex
        {
            get => _wordEndIndex;
            set => _wordEndIndex = value;
        }

        private int _characterStartIndex = -1;

        [XmlAttribute("cs")]
        public int CharacterStartIndex
        {
            get => _characterStartIndex;
            set => _characterStartIndex = value;
        }

        private int _characterEndIndex = -1;

        [XmlAttribute("ce")]
        public int CharacterEndIndex
        {
            get => _characterEndIndex;
            set => _characterEndIndex = value;
        }

        [XmlAttribute("fi")]
        public string FontId { get; set; }

        private int _wo = -1;

        [XmlAttribute("wo")]
        public int Wo
        {
            get => _wo;
            set => _wo = value;
        }

        // Nodename RawFound is used because Found node is used to show found text in UI.
        [XmlElement("RawFound", IsNullable = false)]
        public string RawValue { get; set; }

        [XmlAttribute("pg")]
        public int PageIndex { get; set; }

        [XmlAttribute("p")]
        public int PageNumber { get; set; }

        /// <summary>
        /// The description is written as the Found element, separate from RawValue, which is
        /// written as RawFound.
        /// </summary>
        [XmlElement("Found")]
        public string Description { get; set; }

        [XmlElement("DRect")]
        public SdmPdfRect Dimension { get; set; }
    }
}
