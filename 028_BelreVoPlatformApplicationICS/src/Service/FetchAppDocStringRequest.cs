/*
 * Request for the FetchAppDocString function, which names a stored string by file name, file
 * signature and key.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Service
{
    public class FetchAppDocStringRequest : IcsServiceRequest
    {
        private const string FunctionName = "FetchAppDocString";

        public string FileName { get; set; }

        public string FileSignature { get; set; }

        public string Key { get; set; }

        /// <summary>
        /// A fresh dictionary is built on every read, so later property changes are picked up. An
        /// unset property is passed as null and later encoded as an empty value.
        /// </summary>
        public override IDictionary<string, string> Arguments =>
            new Dictionary<string, string>
            {
                ["FILENAME"] = FileName,
                ["FILESIGNATURE"] = FileSignature,
                ["KEY"] = Key
            };

        public override string Function => FunctionName;
    }
}
