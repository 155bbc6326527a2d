// Stands in for Office (Excel): a picture as a drawing object (Shape.DrawingObject), and the class behind
// it. A camera picture shows the range its formula names; the stand-in draws none and keeps the formula.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("BBDB85B3-AFFA-4F41-8CFA-62613BDE1503")]
    public interface Picture
    {
        /// <summary>The range the picture shows ("=Sheet1!$A$1:$B$2"), "" for a plain picture.</summary>
        string Formula { get; set; }
    }

    public class PictureClass : Picture
    {
        public string Formula { get; set; } = "";
    }
}
