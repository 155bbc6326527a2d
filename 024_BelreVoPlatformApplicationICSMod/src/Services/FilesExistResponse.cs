using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Serialization;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Service;
using log4net;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.Platform.Application.ICS.Model.Services
{
    [Serializable]
    [XmlRoot]
    public class FilesExistResponse : IcsServiceResponse
    {
        private static readonly ILog Log = LogManager.GetLogger(typeof(FilesExistResponse));

        [XmlElement]
        public string Files { get; set; }

        /// <summary>
        ///     Parses the JSON results for reach of the input paths with its file existence
        /// </summary>
        /// <param name="files">Returns results of request for local file existence</param>
        /// <returns>A dictionary of the file path and file existence</returns>
        public static IDictionary<FilePathInfo, bool> DeserializeFilesResponse(string files)
        {
            // An empty dictionary is returned if parsing fails, so callers cannot tell a parse
            // error from a request with no files.
            var dictionary = new Dictionary<FilePathInfo, bool>();

            try
            {
                // Each result object is deserialized whole into a FilePathInfo, with its Exists
                // value read alongside. Duplicate paths make ToDictionary throw, and that is
                // logged like any other parse error.
                dictionary = JObject.Parse(files)["Results"]
                                    .Select(
                                        x =>
                                            new KeyValuePair<FilePathInfo, bool>(
                                                JsonConvert.DeserializeObject<FilePathInfo>(
                                                    x.ToString(Formatting.None)),
                                                (bool) x["Exists"]))
                                    .ToDictionary(x => x.Key, y => y.Value);
            }
            catch (Exception ex)
            {
                // Every failure is logged here and the exception is not rethrown.
                Log.Error("Parse Error.", ex);
            }
            
            return dictionary;
        }
    }
}
