using DMInterfaces.Pitchbook.Models.PrimitivesApi;

namespace BelreVo.OiRemote.Shims.Interfaces
{
    /// <summary>
    /// A Shim to serve PresLink File Contents.
    /// </summary>
    public interface IPresLinkFileContentsShim
    {
        /// <summary>
        /// Get the specific PresLink Info embedded in a shape.
        /// </summary>
        /// <param name="shapeRef">The ShapeRef object of the PowerPoint shape containing the PresLink metadata.</param>
        /// <returns>Information about the linked PresLink file.</returns>
        PresLinkFileContent[] GetPresLinkInfoForShape(ShapeRef shapeRef, string openPresentationId);

        /// <summary>
        /// Get a PresLink File by Filename.
        /// </summary>
        /// <param name="folderPath">The folder path of the requested PresLink file.</param>
        /// <param name="fileName">The filename of the requested PresLink file.</param>
        /// <param name="fileUID">The GUID of the PresLink file if it exists, null if it doesn't exist.</param>
        /// <returns>A byte representation of the PresLink File contents.</returns>
        byte[] ReadPresLinkFileBytes(string folderPath,
            string fileName,
            string fileUID);
    }
}
