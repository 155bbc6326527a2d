/*
 * Exposes a PowerPoint TextFrame2 through Element. It gives the text, the has-text flag, the
 * length and the language id, plus frame-level format, default paragraph format and default run
 * format. Each of these formats is handed out raw by TryGet and wrapped by its property. The
 * paragraphs come as a list of wrappers, and ParentShape leads back to the owning shape.
 */
using Microsoft.Office.Interop.PowerPoint;
using Microsoft.Office.Core;
using System.Collections.Generic;
using TextFrame2 = Microsoft.Office.Interop.PowerPoint.TextFrame2;
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
public interface ICachedTextFrame {
    TextFrame2 Element { get; }
    bool TryGetText(out string value);
    string Text { get; }
    bool TryGetHasText(out bool? value);
    bool? HasText { get; }
    bool TryGetLength(out int? value);
    int? Length { get; }
    bool TryGetLanguageID(out string value);
    string LanguageID { get; }
    bool TryGetTextFrameFormat(out TextFrame2 value);
    ICachedTextFrameFormat TextFrameFormat { get; }
    bool TryGetDefaultParagraphFormat(out ParagraphFormat2 value);
    ICachedParagraphFormat DefaultParagraphFormat { get; }
    bool TryGetDefaultRunFormat(out TextRange2 value);
    ICachedRunFormat DefaultRunFormat { get; }
    IReadOnlyList<ICachedParagraph> Paragraphs { get; }
    ICachedShape ParentShape { get; }
}
