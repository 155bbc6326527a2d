/*
 * Holds a latest-version filename and a read-only collection of filenames matching its base name,
 * deserialized from the LatestVersionFile response.
 */
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;

namespace BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Models
{
    public class LatestVersionFile
    {
        public string LatestVersionFilename { get; }
        public IReadOnlyCollection<string> FilesMatchingBasename { get; }
       
        public LatestVersionFile
            (string latestVersionFilename, IReadOnlyCollection<string> filesMatchingBasename)
        {
            LatestVersionFilename = latestVersionFilename;
            FilesMatchingBasename = filesMatchingBasename;
        }
        
        /// <summary>
        /// Json.NET uses this private constructor, which copies the deserialized sequence into a
        /// list. A null sequence makes ToList throw here, while the public constructor stores its
        /// argument as given.
        /// </summary>
        [JsonConstructor]
        // ReSharper disable once UnusedMember.Local
        private LatestVersionFile(string latestVersionFilename, IEnumerable<string> filesMatchingBasename)
        {
            LatestVersionFilename = latestVersionFilename;
            FilesMatchingBasename = filesMatchingBasename.ToList();
        }
    }
}
