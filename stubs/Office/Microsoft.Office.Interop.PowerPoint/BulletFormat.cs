// Stands in for Office (PowerPoint): a paragraph's bullet, and the class behind it: PowerPoint's view of Office's
// bullet (office's BulletFormat2Class).
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    /// <summary>
    /// Passes each bullet property to a wrapped Office bullet; Style and Type cross between mso and
    /// pp enums by member name through Names.Map, and each Font read builds a new FontClass.
    /// </summary>
    [ComImport, Guid("9A4D7C2E-5B83-4E16-A8F0-3D6C9B2E1F75")]
    public interface BulletFormat
    {
        int Character { get; set; }
        Font Font { get; }
        int Number { get; }
        float RelativeSize { get; set; }
        int StartValue { get; set; }
        PpNumberedBulletStyle Style { get; set; }
        PpBulletType Type { get; set; }
        MsoTriState UseTextColor { get; set; }
        MsoTriState UseTextFont { get; set; }
        MsoTriState Visible { get; set; }
    }

    public class BulletFormatClass : BulletFormat
    {
        private readonly BulletFormat2Class _bullet;

        public BulletFormatClass(BulletFormat2Class bullet)
        {
            _bullet = bullet;
        }

        public int Character { get => _bullet.Character; set => _bullet.Character = value; }
        public Font Font => new FontClass((Font2Class)_bullet.Font);
        public int Number => _bullet.Number;
        public float RelativeSize { get => _bullet.RelativeSize; set => _bullet.RelativeSize = value; }
        public int StartValue { get => _bullet.StartValue; set => _bullet.StartValue = value; }

        public PpNumberedBulletStyle Style
        {
            get => Names.Map<PpNumberedBulletStyle>(_bullet.Style, "mso", "pp");
            set => _bullet.Style = Names.Map<MsoNumberedBulletStyle>(value, "pp", "mso");
        }

        public PpBulletType Type
        {
            get => Names.Map<PpBulletType>(_bullet.Type, "mso", "pp");
            set => _bullet.Type = Names.Map<MsoBulletType>(value, "pp", "mso");
        }

        public MsoTriState UseTextColor { get => _bullet.UseTextColor; set => _bullet.UseTextColor = value; }
        public MsoTriState UseTextFont { get => _bullet.UseTextFont; set => _bullet.UseTextFont = value; }
        public MsoTriState Visible { get => _bullet.Visible; set => _bullet.Visible = value; }
    }
}
