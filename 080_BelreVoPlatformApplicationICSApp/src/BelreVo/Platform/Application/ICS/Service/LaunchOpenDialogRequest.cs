/*
 * Builds a GUI service request that asks for an open-file dialog. It names the function and adds
 * the requested file type to the inherited arguments.
 */
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.ApplicationInterface;
using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.Service
{
  public class LaunchOpenDialogRequest : GuiServiceRequest
  {
    private readonly string _function = "LaunchOpenDialog";

    public FileType FileType { get; private set; }

    public override string Function => _function;

    public override IDictionary<string, string> Arguments
    {
      get
      {
        // A new dictionary is built on each read, so the base arguments are copied rather than
        // changed, and FILE_TYPE holds the file type's description.
        return new Dictionary<string, string>(base.Arguments)
        {
          { "FILE_TYPE", FileType.GetDescription() }
        };
      }
    }

    public LaunchOpenDialogRequest(FileType fileType) : base()
    {
      FileType = fileType;
    }
  }
}
