/*
 * Builds the request that fetches one chartlist document by its location. Each read of Arguments
 * builds a new two-entry map from FilePath.
 */
using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Service;

namespace BelreVo.Platform.Application.ICS.Model.Services
{
    public class FetchChartlistDocumentRequest : IcsServiceRequest
    {
        public FilePathInfo FilePath { get; set; }

        public override string Function => "FetchChartlistDocument";

        public override IDictionary<string, string> Arguments
        {
            get
            {
                var args = new Dictionary<string, string>();
                // Volume and Directory are joined with no separator added. A null FilePath makes
                // this getter throw.
                args["DIRECTORY"] = FilePath.Volume + FilePath.Directory;
                args["FILENAME"] = FilePath.Name;
                return args;
            }
        }

        public FetchChartlistDocumentRequest(FilePathInfo path)
        {
            FilePath = path;
        }
    }
}
