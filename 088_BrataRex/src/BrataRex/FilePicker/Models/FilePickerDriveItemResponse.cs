/*
 * JSON shapes for one picked drive item. Deserialisation throws unless id, webDavUrl and
 * parentReference.driveId are present and non-null. The download URL, read from the
 * @microsoft.graph.downloadUrl annotation, may be missing.
 */
using System.Diagnostics.CodeAnalysis;
using Newtonsoft.Json;

namespace BrataRex.FilePicker.Models
{
   internal class FilePickerDriveItemResponse
    {
        [JsonProperty(PropertyName = "id", Required = Required.Always)]
        public string Id { get; set; }

        [JsonProperty(PropertyName = "webDavUrl", Required = Required.Always)]
        public string WebDavUrl { get; set; }

        [JsonProperty(PropertyName = "parentReference", Required = Required.Always)]
        public ParentReference ParentReference { get; set; }

        [JsonProperty(PropertyName = "@microsoft.graph.downloadUrl")]
        public string DownloadUrl { get; set; }
    }

    internal class ParentReference
    {
        [JsonProperty(PropertyName = "driveId", Required = Required.Always)]
        public string DriveId { get; set; }
    }
}
