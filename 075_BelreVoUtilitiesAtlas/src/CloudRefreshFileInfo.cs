/*
 * Holds one file's name, path and id, as the storage helper reads them from JSON.
 */
namespace BelreVo.Utilities.Atlas
{
    public class CloudRefreshFileInfo
    {
        public string Name { get; set; }

        public string Path { get; set; }

        public string Id { get; set; }
    }
}
