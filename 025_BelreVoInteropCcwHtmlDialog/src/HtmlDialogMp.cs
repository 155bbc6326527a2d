using System;
using System.Runtime.InteropServices;

namespace BelreVo.Interop.Ccw.HtmlDialog;

/// <summary>
/// BelreVo Common component html dialog wrapper class.
/// </summary>
[ComVisible(true)]
[Guid("FAA3DF94-8F49-4F12-B2FE-7A8401A4D049")]
[ClassInterface(ClassInterfaceType.None)]
[ComSourceInterfaces(typeof(IHtmlDialogEvents))]
public sealed class HtmlDialogMp : HtmlDialogBase
{
}
