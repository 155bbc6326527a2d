// Stands in for Office (PowerPoint): the background of a table: its fill, shadow and reflection; and the class behind
// it. A new table's background has no fill. The stand-in holds no pictures, so the picture is refused.
using System;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("8D4B2F6A-9C17-4E35-A1E8-5B7D3C9F2A64")]
    public interface TableBackground
    {
        FillFormat Fill { get; }
        PictureFormat Picture { get; }
        ReflectionFormat Reflection { get; }
        ShadowFormat Shadow { get; }
    }

    public class TableBackgroundClass : TableBackground
    {
        internal TableBackgroundClass(Func<MsoThemeColorIndex, int?> theme)
        {
            Fill = new FillFormatClass(0xFFFFFF, theme) { Visible = MsoTriState.msoFalse };
            Shadow = new ShadowFormatClass(theme);
        }

        public FillFormat Fill { get; }
        public PictureFormat Picture => throw new COMException("The table's background has no picture.");
        public ReflectionFormat Reflection { get; } = new ReflectionFormatClass();
        public ShadowFormat Shadow { get; }
    }
}
