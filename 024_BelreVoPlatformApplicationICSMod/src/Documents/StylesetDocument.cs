using System.Diagnostics.Contracts;
using System.IO;
using System.Text;
using BelreVo.Platform.Application.ICS.Model.Serialization;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.Documents
{
    /// <summary>
    /// Information about the stylesheet. Unlike ChartDocument this class will never have
    /// empty/nullable information.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class StylesetDocument
    {
        /// <summary>
        /// Both fields start non-null and the setters replace null with empties, keeping the
        /// no-null promise of this class.
        /// </summary>
        private DocumentInfo _documentInfo = DocumentInfo.Empty;
        private string _stylesetXml = string.Empty;

        /// <summary>
        /// Empty styleset doc.
        /// </summary>
        public static StylesetDocument Empty
        {
            get
            {
                Contract.Ensures(Contract.Result<StylesetDocument>() != null);
                StylesetDocument empty = new StylesetDocument(DocumentInfo.Empty);
                return empty;
            }
        }

        /// <summary>
        /// Styleset with empty info.
        /// </summary>
        public StylesetDocument()
            : this(DocumentInfo.Empty)
        {
        }

        /// <summary>
        /// Document info associated with the styleset document.
        /// </summary>
        [JsonProperty("DocumentInfo")]
        [JsonConverter(typeof(DocumentInfoJsonConverter))]
        public DocumentInfo DocumentInfo
        {
            get { return _documentInfo; }
            set { _documentInfo = value ?? DocumentInfo.Empty; }
        }

        /// <summary>
        /// The entire styleset XML document.
        /// </summary>
        [JsonProperty("StylesetXml")]
        public string StylesetXml
        {
            get { return _stylesetXml; }
            set { _stylesetXml = value ?? string.Empty; }
        }

        /// <summary>
        /// The current format version of this style sheet document.
        /// </summary>
        [JsonProperty("FormatVersion")]
        public int FormatVersion
        {
            // Fixed at 1 and read-only, so it is written out but ignored when reading.
            get { return 1; }
        }

        /// <summary>
        /// Gets the styleset XML document as a memory stream.
        /// </summary>
        /// <returns>A Styleset document as a memory stream.</returns>
        public MemoryStream StylesetMemoryStream { 
            get
            {
                // A new stream each time, holding the XML as UTF-8; the caller owns and disposes
                // it.
                return new MemoryStream(Encoding.UTF8.GetBytes(_stylesetXml));
            }
        }

        public StylesetDocument(DocumentInfo docInfo)
        {
            DocumentInfo = docInfo;
        }

        public static StylesetDocument CopyDocument(StylesetDocument doc, DocumentInfo newDocInfo)
        {
            // The old document's info is not kept; only the XML is carried over to the new info.
            return new StylesetDocument(newDocInfo)
            {
                StylesetXml = doc.StylesetXml
            };
        }

        public static string Serialize(StylesetDocument doc)
        {
            Contract.Requires(doc != null);

            string serializedInfo = JsonConvert.SerializeObject(doc);

            return serializedInfo;
        }

        public static StylesetDocument Deserialize(string serializedDoc)
        {
            Contract.Requires(serializedDoc != null);

            // May return null for input such as "null"; the no-null promise covers only the
            // members.
            StylesetDocument deserialized = JsonConvert.DeserializeObject<StylesetDocument>(serializedDoc);

            return deserialized;
        }
    }
}
