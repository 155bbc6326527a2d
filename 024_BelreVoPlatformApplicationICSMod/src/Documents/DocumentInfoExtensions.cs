/*
 * Adds a shortcut that asks FilePathInfo whether a document info's GUI file path counts as empty.
 */
using BelreVo.Platform.Application.ICS.IO;

namespace BelreVo.Platform.Application.ICS.Model.Documents
{
    public static class DocumentInfoExtensions
    {
        public static bool HasEmptyPath(this DocumentInfo docInfo)
        {
            return FilePathInfo.IsPathEmpty(docInfo.GuiFilePathInfo);
        }
    }
}
