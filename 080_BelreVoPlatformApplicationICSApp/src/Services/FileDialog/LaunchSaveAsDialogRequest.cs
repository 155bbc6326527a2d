/*
 * Builds the request that asks the GUI service layer to open a save-as dialog. The constructor
 * fixes the file type, callers set the path and description, and Arguments turns these into named
 * string entries added to the base arguments.
 */
namespace BelreVo.Platform.Application.ICS.Application.Services.FileDialog
{
    using System.Collections.Generic;

    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.General;
    using BelreVo.Platform.Application.ICS.IO;
    using BelreVo.Platform.Application.ICS.Service;

    public class LaunchSaveAsDialogRequest : GuiServiceRequest
    {
        public FileType FileType { get; private set; }
        public FilePathInfo FilePath { get; set; }
        public string FileDescription { get; set; }

        private readonly string _function = "LaunchSaveAsDialog";
        public override string Function { get { return _function; } }

        public override IDictionary<string, string> Arguments
        {
            get
            {
                // A new dictionary is built on each read: the base entries are copied first, then
                // three entries are added. The collection initializer calls Add, so a base
                // argument that already uses one of these keys makes Add throw ArgumentException.
                // A null description is sent as an empty string.
                return new Dictionary<string, string>(base.Arguments)
                {
                    { "FILE_TYPE", FileType.GetDescription() },
                    { "FILE_NAME", FilePath.Name },
                    { "FILE_DESCRIPTION", FileDescription ?? string.Empty }
                };
            }
        }

        public LaunchSaveAsDialogRequest(FileType fileType)
        {
            FileType = fileType;
        }
    }
}
