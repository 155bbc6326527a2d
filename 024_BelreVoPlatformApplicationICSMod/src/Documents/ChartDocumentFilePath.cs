using BelreVo.Platform.Application.ICS.IO;

namespace BelreVo.Platform.Application.ICS.Model.Documents
{
    /// <summary>
    /// The path of a chart document: the chart file itself (the base path) and, for a chart that
    /// has unsaved edits kept elsewhere, the working copy that is read in its place.
    /// </summary>
    public sealed class ChartDocumentFilePath
    {
        private ChartDocumentFilePath(FilePathInfo basePath, FilePathInfo workingPath)
        {
            BasePath = basePath;
            WorkingPath = workingPath;
        }

        public FilePathInfo BasePath { get; }

        public FilePathInfo WorkingPath { get; }

        public static ChartDocumentFilePath SinglePath(FilePathInfo path)
        {
            return new ChartDocumentFilePath(path, FilePathInfo.Empty);
        }

        public static ChartDocumentFilePath PathWithBaseAndWorkingPaths(FilePathInfo basePath, FilePathInfo workingPath)
        {
            return new ChartDocumentFilePath(basePath, workingPath);
        }

        public bool HasWorkingPath()
        {
            return !FilePathInfo.IsPathEmpty(WorkingPath);
        }

        /// <summary>
        /// The same chart without its working copy.
        /// </summary>
        public ChartDocumentFilePath FilePathWithBaseOnly()
        {
            return SinglePath(BasePath);
        }

        /// <summary>
        /// The file the document is read from: the working copy when there is one.
        /// </summary>
        public FilePathInfo ToFilePathInfo()
        {
            return HasWorkingPath() ? WorkingPath : BasePath;
        }
    }
}
