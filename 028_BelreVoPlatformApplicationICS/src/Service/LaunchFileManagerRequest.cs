/*
 * GUI request invoking LaunchFileManager that sends only the parent window handle.
 */
namespace BelreVo.Platform.Application.ICS.Service
{
    public sealed class LaunchFileManagerRequest : GuiServiceRequest
    {
		public override string Function => "LaunchFileManager";
	}
}
