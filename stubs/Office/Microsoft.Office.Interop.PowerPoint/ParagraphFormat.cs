// Stands in for Office (PowerPoint): the format of the paragraphs of a range of text or a text style level, and the
// class behind it: PowerPoint's view of Office's paragraph format (office's ParagraphFormat2Class), whose values
// it names with PowerPoint's enumerations.
using System;
using System.Linq;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("2C8F5A3D-6E19-4B72-93D4-A5B1E7C0F648")]
    public interface ParagraphFormat
    {
        PpParagraphAlignment Alignment { get; set; }
        PpBaselineAlignment BaseLineAlignment { get; set; }
        BulletFormat Bullet { get; }
        MsoTriState FarEastLineBreakControl { get; set; }
        MsoTriState HangingPunctuation { get; set; }
        MsoTriState LineRuleAfter { get; set; }
        MsoTriState LineRuleBefore { get; set; }
        MsoTriState LineRuleWithin { get; set; }
        float SpaceAfter { get; set; }
        float SpaceBefore { get; set; }
        float SpaceWithin { get; set; }
        PpDirection TextDirection { get; set; }
        MsoTriState WordWrap { get; set; }
    }

    public class ParagraphFormatClass : ParagraphFormat
    {
        private readonly ParagraphFormat2Class _format;

        public ParagraphFormatClass(ParagraphFormat2Class format)
        {
            _format = format;
        }

        public PpParagraphAlignment Alignment
        {
            get => Names.Map<PpParagraphAlignment>(_format.Alignment, "msoAlign", "ppAlign");
            set => _format.Alignment = Names.Map<MsoParagraphAlignment>(value, "ppAlign", "msoAlign");
        }

        public PpBaselineAlignment BaseLineAlignment
        {
            get => Names.Map<PpBaselineAlignment>(_format.BaselineAlignment, "mso", "pp");
            set => _format.BaselineAlignment = Names.Map<MsoBaselineAlignment>(value, "pp", "mso");
        }

        public BulletFormat Bullet => new BulletFormatClass((BulletFormat2Class)_format.Bullet);
        public MsoTriState FarEastLineBreakControl { get => _format.FarEastLineBreakLevel; set => _format.FarEastLineBreakLevel = value; }
        public MsoTriState HangingPunctuation { get => _format.HangingPunctuation; set => _format.HangingPunctuation = value; }
        public MsoTriState LineRuleAfter { get => _format.LineRuleAfter; set => _format.LineRuleAfter = value; }
        public MsoTriState LineRuleBefore { get => _format.LineRuleBefore; set => _format.LineRuleBefore = value; }
        public MsoTriState LineRuleWithin { get => _format.LineRuleWithin; set => _format.LineRuleWithin = value; }
        public float SpaceAfter { get => _format.SpaceAfter; set => _format.SpaceAfter = value; }
        public float SpaceBefore { get => _format.SpaceBefore; set => _format.SpaceBefore = value; }
        public float SpaceWithin { get => _format.SpaceWithin; set => _format.SpaceWithin = value; }

        public PpDirection TextDirection
        {
            get => Names.Map<PpDirection>(_format.TextDirection, "msoTextDirection", "ppDirection");
            set => _format.TextDirection = Names.Map<MsoTextDirection>(value, "ppDirection", "msoTextDirection");
        }

        public MsoTriState WordWrap { get => _format.WordWrap; set => _format.WordWrap = value; }
    }

    /// <summary>Office's and PowerPoint's enumerations name the same values alike but for their prefixes.</summary>
    internal static class Names
    {
        public static T Map<T>(Enum value, string fromPrefix, string toPrefix)
        {
            string name = value.ToString();
            // Every mixed value maps to the first member of T whose name ends in Mixed, so the two
            // mixed members' names need not match apart from their prefixes.
            if (name.EndsWith("Mixed"))
                return (T)Enum.Parse(typeof(T), Enum.GetNames(typeof(T)).First(n => n.EndsWith("Mixed")));
            // A name without the expected prefix, or with no counterpart in T, throws a
            // COMException instead of giving a value.
            if (!name.StartsWith(fromPrefix) || !Enum.IsDefined(typeof(T), toPrefix + name.Substring(fromPrefix.Length)))
                throw new COMException("No " + typeof(T).Name + " stands for " + name + ".");
            return (T)Enum.Parse(typeof(T), toPrefix + name.Substring(fromPrefix.Length));
        }
    }
}
