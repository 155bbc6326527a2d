/*
 * Builds the request that renames a chartlist document. Both locations are fixed at construction,
 * and each read of Arguments turns them into strings through FilePathInfo.ToString.
 */
using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Service;

namespace BelreVo.Platform.Application.ICS.Model.Services
{
    public class RenameChartlistDocumentRequest : IcsServiceRequest
    {
        public FilePathInfo OldPath { get; private set; }

        public FilePathInfo NewPath { get; private set; }

        public override string Function => "RenameChartlistDocument";

        public override IDictionary<string, string> Arguments
        {
            get
            {
                var args = new Dictionary<string, string>();
                args["OLD_Path"] = OldPath.ToString();
                args["NEW_Path"] = NewPath.ToString();
                return args;
            }
        }

        public RenameChartlistDocumentRequest(FilePathInfo oldPath, FilePathInfo newPath)
        {
            // An empty new path throws before either path is stored. This means Arguments never
            // sends an empty new location.
            if (FilePathInfo.IsPathEmpty(newPath)) throw new System.ArgumentNullException(nameof(oldPath));
            if (FilePathInfo.IsPathEmpty(newPath)) throw new System.ArgumentException(nameof(newPath));
            OldPath = oldPath;
            NewPath = newPath;
        }
    }
}
