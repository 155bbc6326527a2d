/*
 * Builds the request that saves one chartlist document. The whole chartlist is serialized to
 * compact JSON and sent with its location, description, overwrite flag and format version.
 */
using System.Collections.Generic;
using System.Globalization;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Service;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.Services
{
    public class SaveChartlistDocumentRequest : IcsServiceRequest
    {
        public ChartlistDocument ChartlistDoc { get; private set; }

        public bool OverwriteFile { get; set; }

        public override string Function => "SaveChartlistDocument";

        public override IDictionary<string, string> Arguments
        {
            get
            {
                var dictionary = new Dictionary<string, string>();
                FilePathInfo path = ChartlistDoc.DocumentInfo.GuiFilePathInfo;
                // Directory is built the same way as in the fetch request, by joining volume and
                // directory with no separator.
                dictionary["DIRECTORY"] = path.Volume + path.Directory;
                dictionary["FILENAME"] = path.Name;
                dictionary["CHARTLISTJSON"] = ChartlistDocument.ToJson(ChartlistDoc,Formatting.None);
                // bool.ToString sends "True" or "False" here, not the "1"/"0" form used when
                // saving chart documents.
                dictionary["OVERWRITEFILE"] = OverwriteFile.ToString();
                dictionary["DESCRIPTION"] = ChartlistDoc.DocumentInfo.Description;
                // Invariant culture keeps the version text the same whatever the user's regional
                // settings.
                dictionary["FORMATVERSION"] = ChartlistDoc.FormatVersion.ToString(CultureInfo.InvariantCulture);
                return dictionary;
            }
        }

        public SaveChartlistDocumentRequest(ChartlistDocument doc)
        {
            if (doc == null) throw new System.ArgumentNullException("The document provided is null.");
            ChartlistDoc = doc;
        }
    }
}
