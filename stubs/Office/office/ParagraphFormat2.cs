// Stands in for Office: the format of the paragraphs of a range of text, and the class behind it. It reads the
// first paragraph of the range; setting a property sets every paragraph of the range.
using System;
using System.Linq;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    /// <summary>
    /// Office's ParagraphFormat2 gives a mixed value such as msoTriStateMixed when the range's
    /// paragraphs differ, and it also offers TabStops. This one has neither a mixed reading nor
    /// TabStops.
    /// </summary>
    [ComImport, Guid("996A9ECA-F3DA-48B5-8052-43E07C85B1E7"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface ParagraphFormat2 : _IMsoDispObj
    {
        MsoParagraphAlignment Alignment { get; set; }
        MsoBaselineAlignment BaselineAlignment { get; set; }
        BulletFormat2 Bullet { get; }
        MsoTriState FarEastLineBreakLevel { get; set; }
        float FirstLineIndent { get; set; }
        MsoTriState HangingPunctuation { get; set; }
        int IndentLevel { get; set; }
        float LeftIndent { get; set; }
        MsoTriState LineRuleAfter { get; set; }
        MsoTriState LineRuleBefore { get; set; }
        MsoTriState LineRuleWithin { get; set; }
        float RightIndent { get; set; }
        float SpaceAfter { get; set; }
        float SpaceBefore { get; set; }
        float SpaceWithin { get; set; }
        MsoTextDirection TextDirection { get; set; }
        MsoTriState WordWrap { get; set; }
    }

    public class ParagraphFormat2Class : ParagraphFormat2
    {
        private readonly TextStore _store;
        private readonly int _start;
        private readonly int _length;

        public ParagraphFormat2Class(TextStore store, int start, int length)
        {
            _store = store;
            _start = start;
            _length = length;
        }

        private ParagraphState First => _store.Paragraph(_store.ParagraphIndexAt(_start));

        private void Set(Action<ParagraphState> change)
        {
            int first = _store.ParagraphIndexAt(_start);
            int last = Math.Max(first, _store.ParagraphIndexAt(Math.Max(_start, _start + _length - 1)));
            for (int i = first; i <= last && i < _store.ParagraphCount; i++)
                change(_store.Paragraph(i));
        }

        private static MsoTriState Tri(bool value) => value ? MsoTriState.msoTrue : MsoTriState.msoFalse;
        private static bool On(MsoTriState value) => value == MsoTriState.msoTrue || value == MsoTriState.msoCTrue;

        public MsoParagraphAlignment Alignment { get => First.Alignment; set => Set(p => p.Alignment = value); }
        public MsoBaselineAlignment BaselineAlignment { get => First.BaselineAlignment; set => Set(p => p.BaselineAlignment = value); }

        /// <summary>The first paragraph's bullet; a numbered bullet shows its place among the numbered paragraphs
        /// of its level that run on before it.</summary>
        public BulletFormat2 Bullet
        {
            get
            {
                int index = _store.ParagraphIndexAt(_start);
                var bullet = _store.Paragraph(index).Bullet;
                int number = bullet.StartValue;
                for (int i = index - 1; i >= 0; i--)
                {
                    var before = _store.Paragraph(i);
                    if (before.IndentLevel < _store.Paragraph(index).IndentLevel || before.Bullet.Type != MsoBulletType.msoBulletNumbered)
                        break;
                    if (before.IndentLevel == _store.Paragraph(index).IndentLevel)
                        number++;
                }
                bullet.Number = number;
                return bullet;
            }
        }

        public MsoTriState FarEastLineBreakLevel { get => Tri(First.FarEastLineBreak); set => Set(p => p.FarEastLineBreak = On(value)); }
        public float FirstLineIndent { get => First.FirstLineIndent; set => Set(p => p.FirstLineIndent = value); }
        public MsoTriState HangingPunctuation { get => Tri(First.HangingPunctuation); set => Set(p => p.HangingPunctuation = On(value)); }

        public int IndentLevel
        {
            get => First.IndentLevel;
            set => Set(p => p.IndentLevel = value >= 1 && value <= 9 ? value : throw new COMException("The indent level is 1 to 9."));
        }

        public float LeftIndent { get => First.LeftIndent; set => Set(p => p.LeftIndent = value); }
        public MsoTriState LineRuleAfter { get => Tri(First.LineRuleAfter); set => Set(p => p.LineRuleAfter = On(value)); }
        public MsoTriState LineRuleBefore { get => Tri(First.LineRuleBefore); set => Set(p => p.LineRuleBefore = On(value)); }
        public MsoTriState LineRuleWithin { get => Tri(First.LineRuleWithin); set => Set(p => p.LineRuleWithin = On(value)); }
        public float RightIndent { get => First.RightIndent; set => Set(p => p.RightIndent = value); }
        public float SpaceAfter { get => First.SpaceAfter; set => Set(p => p.SpaceAfter = value); }
        public float SpaceBefore { get => First.SpaceBefore; set => Set(p => p.SpaceBefore = value); }
        public float SpaceWithin { get => First.SpaceWithin; set => Set(p => p.SpaceWithin = value); }
        public MsoTextDirection TextDirection { get => First.TextDirection; set => Set(p => p.TextDirection = value); }
        public MsoTriState WordWrap { get => Tri(First.WordWrap); set => Set(p => p.WordWrap = On(value)); }
    }
}
