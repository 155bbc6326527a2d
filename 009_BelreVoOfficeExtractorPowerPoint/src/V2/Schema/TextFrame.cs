/*
 * Text frame: full text, paragraphs, default paragraph and run formats, language id, layout format
 * and a back-link to its shape. HasText and Length are stored values, not derived from Text, so
 * they can disagree with it.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema
{
    using wapp = BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
    using wappEnums = BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using System.Collections.Generic;

    public class TextFrame
    {
        public bool? HasText { get; set; }
        public string LanguageID { get; set; }
        public TextFrameFormat TextFrameFormat { get; set; }
        public string Text { get; set; }
        public IList<Paragraph> Paragraphs { get; set; }
        public ParagraphFormat DefaultParagraphFormat { get; set; }
        public RunFormat DefaultRunFormat { get; set; }
        public Shape ParentShape { get; set; }
        public int? Length { get; set; }
    }
}
