/*
 * Immutable file name and path. Json.NET fills them through the constructor because the properties
 * have no setters.
 */
using Newtonsoft.Json;

namespace BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Models
{
    public class FileInfo
    {
        public string Name { get; }
        public string Path { get; }

        [JsonConstructor]
        public FileInfo(string name, string path)
        {
            Name = name;
            Path = path;
        }
    }
}
