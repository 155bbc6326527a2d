// Stands in for Office: a paragraph's bullet. The interface is 061's copy
// (src/Microsoft/Office/Core/BulletFormat2.Interop.cs); this is the class behind it, kept per paragraph.
namespace Microsoft.Office.Core
{
    public class BulletFormat2Class : BulletFormat2
    {
        private FontState _font = new FontState();

        public int Character { get; set; } = 8226;
        public Font2 Font => new Font2Class(_font, f => _font = f);

        /// <summary>The number a numbered bullet shows; set by the paragraph that holds it.</summary>
        public int Number { get; internal set; } = 1;

        public float RelativeSize { get; set; } = 1;
        public int StartValue { get; set; } = 1;
        public MsoNumberedBulletStyle Style { get; set; } = MsoNumberedBulletStyle.msoBulletArabicPeriod;
        public MsoBulletType Type { get; set; } = MsoBulletType.msoBulletNone;
        public MsoTriState UseTextColor { get; set; } = MsoTriState.msoTrue;
        public MsoTriState UseTextFont { get; set; } = MsoTriState.msoTrue;

        /// <summary>A bullet is visible when it is of some type.</summary>
        public MsoTriState Visible
        {
            get => Type == MsoBulletType.msoBulletNone ? MsoTriState.msoFalse : MsoTriState.msoTrue;
            set => Type = value == MsoTriState.msoTrue
                ? (Type == MsoBulletType.msoBulletNone ? MsoBulletType.msoBulletUnnumbered : Type)
                : MsoBulletType.msoBulletNone;
        }

        public BulletFormat2Class Clone()
        {
            var copy = (BulletFormat2Class)MemberwiseClone();
            copy._font = _font.Clone();
            return copy;
        }
    }
}
