/*
 * Builds a GUI service request for a rename dialog, sending the file type, current name, directory
 * and description as arguments.
 */
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.ApplicationInterface;
using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.Service
{
  public class LaunchRenameDialogRequest : GuiServiceRequest
  {
    public FileType FileType { get; private set; }

    public FilePathInfo FilePath { get; set; }

    public string FileDescription { get; set; }

    public override string Function
    {
      get { return "LaunchRenameDialog"; }
    }

    public override IDictionary<string, string> Arguments
    {
      get
      {
        // FilePath must be set before Arguments is read, because its Name, Volume and Directory
        // are read directly. FILE_DIRECTORY joins Volume and Directory, and a null description is
        // sent as empty text.
        return new Dictionary<string, string>(base.Arguments)
        {
          { "FILE_TYPE", FileType.GetDescription() },
          { "FILE_NAME", FilePath.Name },
          { "FILE_DIRECTORY", FilePath.Volume + FilePath.Directory },
          { "FILE_DESCRIPTION", FileDescription ?? string.Empty }
        };
      }
    }

    public LaunchRenameDialogRequest(FileType fileType) : base()
    {
      FileType = fileType;
    }
  }
}
