using BelreVo.SDM.Lib.Models;
using System.Xml.Serialization;

namespace BelreVo.SDM.WPF.Model.General
{
    /// <summary>
    /// PDF needed data structure to find individual data
    /// </summary>
    [XmlRoot("DIdx", Namespace = "", IsNullable = false)]
    public struct SdmPdfWord
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="SdmPdfWord" /> struct.
        /// </summary>
        /// <param name="pageNumber">The page number.</param>
        /// <param name="rotation">The rotation.</param>
        /// <param name="wordStartIndex">Start index of the word.</param>
        /// <param name="wordEndIndex">End index of the word.</param>
        /// <param name="characterStartIndex">Start index of the character.</param>
        /// <param name="characterEndIndex">End index of the character.</param>
        /// <param name="fontId">The font identifier.</param>
        /// <param name="value">The value.</param>
        /// <param name="boundingBox">The bounding box.</param>
        public SdmPdfWord(int pageNumber, int rotation, int wordStartIndex, int wordEndIndex, int characterStartIndex,
            int characterEndIndex, int fontId, string value, Rect boundingBox) : this()
        {
            // The incoming page number is zero-based: it is stored as-is in pg and one higher in
            // p, so a first page given as 0 writes pg="0" and p="1".
            PageIndex = pageNumber;
            // Both attributes are written, so code that edits one page field after construction
            // must update the other as well.
            PageNumber = pageNumber + 1;
            // Rotation is stored exactly as given; this struct applies no range check or
            // normalization.
            Rotation = rotation;
            WordStartIndex = wordStartIndex;
            WordEndIndex = wordEndIndex;
            CharacterStartIndex = characterStartIndex;
            CharacterEndIndex = characterEndIndex;
            FontId = fontId;
            // Value and RawValue begin as the same text, so later changes to Value leave the
            // extracted text in RawValue for comparison.
            Value = value;
            RawValue = value;
            // The rectangle sides are cut to whole numbers here, so positions read back from the
            // XML may differ from the source by a fraction of a unit.
            BoundingBox = new SdmPdfRect(boundingBox);
        }

        /// <summary>
        /// Gets or sets the index of the page.
        /// </summary>        
        [XmlAttribute("pg")]
        public int PageIndex { get; set; }

        /// <summary>
        /// Gets or sets the page number.
        /// </summary>
        [XmlAttribute("p")]
        public int PageNumber { get; set; }

        /// <summary>
        /// Gets or sets the rotation.
        /// </summary>
        [XmlAttribute("r")]
        public int Rotation { get; set; }

        /// <summary>
        /// Gets or sets the start index of the word.
        /// </summary>
        [XmlAttribute("ws")]
        public int WordStartIndex { get; set; }

        /// <summary>
        /// Gets or sets the end index of the word.
        /// </summary>
        [XmlAttribute("we")]
        public int WordEndIndex { get; set; }

        /// <summary>
        /// Gets or sets the start index of the character.
        /// </summary>
        [XmlAttribute("cs")]
        public int CharacterStartIndex { get; set; }

        /// <summary>
        /// Gets or sets the end index of the character.
        /// </summary>
        [XmlAttribute("ce")]
        public int CharacterEndIndex { get; set; }

        /// <summary>
        /// Gets or sets the font identifier.
        /// </summary>
        [XmlAttribute("fi")]
        public int FontId { get; set; }

        /// <summary>
        /// Gets or sets the value.
        /// </summary>
        [XmlElement("Found")]
        public string Value { get; set; }

        /// <summary>
        /// Gets or sets the raw value.
        /// </summary>
        /// <value>
        /// The raw value.
        /// </value>
        [XmlElement("RawFound")]
        public string RawValue { get; set; }

        /// <summary>
        /// Gets or sets the extended data.
        /// </summary>
        /// <value>
        /// The extended data.
        /// </value>
        [XmlElement("ExtData")]
        public int ExtendedData { get; set; }

        /// <summary>
        /// Gets or sets the PDF rect.
        /// </summary>
        /// <value>
        /// The PDF rect.
        /// </value>
        [XmlElement("DRect")]
        public SdmPdfRect BoundingBox { get; set; }
    }
}
