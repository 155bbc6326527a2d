using System.Diagnostics.CodeAnalysis;
using DMUtilities;

namespace BelreVo.SDM.WPF.Model.General
{
    /// <summary>
    /// Combination of the PDF page dimension and the bounding box area
    /// </summary>
    public class SdmPdfPageDimensionInfoCollection
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="SdmPdfPageDimensionInfoCollection"/> class.
        /// </summary>
        public SdmPdfPageDimensionInfoCollection()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SdmPdfPageDimensionInfoCollection"/> class.
        /// </summary>
        public SdmPdfPageDimensionInfoCollection(SdmPdfPageDimensionInfo bbox, SdmPdfPageDimensionInfo pgdim)
        {
            // Either part may be null here; a null part makes ToFormattedXmlString throw when it
            // reads its root.
            Pgdim = pgdim;
            BBox = bbox;
        }

        public SdmPdfPageDimensionInfo BBox { get; set; }
        public SdmPdfPageDimensionInfo Pgdim { get; set; }

        /// <summary>
        /// Builds a DPINFOS root holding the bounding box element first and the page dimension
        /// element second, so readers that go by position must keep this order.
        /// </summary>
        public string ToFormattedXmlString()
        {
            var doc = new System.Xml.Linq.XDocument();
            doc.Add(new System.Xml.Linq.XElement("DPINFOS"));

            var bxdoc = XmlHelper.ToXmlDocument(BBox);
            var pgdoc = XmlHelper.ToXmlDocument(Pgdim);
            var dpInfos = doc.Root;
            // The root was added just above, so this branch only guards the nullable type of Root.
            if (dpInfos == null)
            {
                return null;
            }

            // Adding a root that already has a parent makes XElement copy it, so the serialized
            // documents are left unchanged.
            dpInfos.Add(bxdoc.Root);
            dpInfos.Add(pgdoc.Root);

            return doc.ToString();
        }
    }
}
