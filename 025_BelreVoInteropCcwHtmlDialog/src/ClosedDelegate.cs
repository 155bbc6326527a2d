using System.Runtime.InteropServices;

namespace BelreVo.Interop.Ccw.HtmlDialog;

/// <summary>
/// A delegate delegated when a dialog is closed by user or script
/// </summary>
/// <param name="sender">A class reference where an event comes from</param>
[ComVisible(true)]
[Guid("6A521892-D1D3-4137-AA63-E7D052029C66")]
public delegate void ClosedDelegate(IHtmlDialog sender);
