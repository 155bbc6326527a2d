using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Service;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.Services
{
    public class FilesExistRequest : IcsServiceRequest
    {
        private readonly string _filesJson;
        public readonly IEnumerable<FilePathInfo> Files;

        /// <summary>
        ///     Determines if multiple file paths exist on the local machine
        /// </summary>
        /// <param name="files">Multiple file paths</param>
        /// <returns>Dictionary of file paths and corresponding boolean values of existence</returns>
        public FilesExistRequest(IEnumerable<FilePathInfo> files)
        {
            // The paths are sent as JSON in the form {"Files": [...]}.
            var dictionary = new Dictionary<string, IEnumerable<FilePathInfo>>
            {
                {"Files", files}
            };

            _filesJson = JsonConvert.SerializeObject(dictionary);
            // The same sequence is kept, so callers can match the response keys to the input.
            Files = files;
        }

        public override string Function => "FilesExist";

        public override IDictionary<string, string> Arguments
        {
            get
            {
                // A new dictionary is built on every read, so changing it does not affect the
                // request.
                var args = new Dictionary<string, string>
                {
                    {"FILENAMES", _filesJson}
                };

                return args;
            }
        }
    }
}
