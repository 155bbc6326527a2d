/*
 * Builds one request that saves a batch of chart documents. Each document becomes a set of
 * argument keys ending in its position in the list. IsExecutable allows the request only when
 * every document has a path and a template.
 */
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Service;

namespace BelreVo.Platform.Application.ICS.Model.Services
{
    public class SaveChartDocumentRequest : IcsServiceRequest
    {
        private readonly string _function = "SaveChartDocuments";
        public List<ChartDocument> Documents { get; private set; }
        public bool OverwriteFile { get; set; }
        public override string Function => _function;

        public SaveChartDocumentRequest(List<ChartDocument> documents)
        {
            if (documents == null)
            {
                throw new System.ArgumentNullException("Must provide a document.");
            }
            Documents = documents;
        }

        public override bool IsExecutable()
        {
            // All returns true for an empty list. A request with no documents therefore counts as
            // executable and sends no per-document keys.
            return Documents.All(document => (!ICS.IO.FilePathInfo.IsPathEmpty(document.DocumentInfo.GuiFilePathInfo) &&
                                              !string.IsNullOrEmpty(document.Template)));
        }

        public override IDictionary<string, string> Arguments
        {
            get
            {
                var dictionary = new Dictionary<string, string>(System.StringComparer.OrdinalIgnoreCase);

                var counter = 0;
                // The suffix follows list order: the first document's keys end in _0 and the
                // second's in _1. This lets the receiver group each document's values by index.
                foreach (var document in Documents)
                {
                    dictionary["FILE_PATH_" + counter] = document.DocumentInfo.GuiFilePathInfo.ToString();
                    // Dots are removed from the signature, so a signature of ".abc" is sent as
                    // "abc".
                    dictionary["FILE_EXTENSION_" + counter] =
                        new string(document.DocumentInfo.GuiFilePathInfo.Signature.Where(c => c != '.').ToArray());
                    // The one OverwriteFile flag is repeated for every document, sent as "1" or
                    // "0".
                    dictionary["OVERWRITE_FILE_" + counter] = OverwriteFile ? "1" : "0";
                    dictionary["CHART_TEMPLATE_" + counter] = document.Template;
                    dictionary["CHART_TYPE_" + counter] = document.ChartType.GetDescription();
                    dictionary["CHART_DRAWING_TOOLS_" + counter] = document.DrawingTools;
                    dictionary["CHARTING_FEATURE_COLLECTION_" + counter] =
                        document.FeatureCollection.ToJson();
                    dictionary["FILE_DESCRIPTION_" + counter] = document.DocumentInfo.Description;
                    dictionary["FORMAT_VERSION_" + counter] = document.FormatVersion.ToString();
                    ++counter;
                }
                return dictionary;
            }
        }
    }
}
