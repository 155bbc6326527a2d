/*
 * Checks whether a directory exists at the given path.
 */
namespace BelreVo.Utilities.Office
{
    public interface IDirectoryService
    {
        bool Exists(string path);
    }
}
