using System;
using BelreVo.Platform.Application.ICS.IO;

namespace BelreVo.Platform.Application.ICS.Service
{
    /// <summary>
    /// The answer of a file dialog (open, save as, rename): the file chosen and how the dialog ended.
    /// </summary>
    public interface IFileDialogResponse
    {
        bool UseDocumentAsDefault { get; }
        FilePathInfo FilePath { get; }
        string FileDescription { get; }
        IcsServiceStatus Status { get; }
        Exception Exception { get; }
        string Message { get; }
    }
}
