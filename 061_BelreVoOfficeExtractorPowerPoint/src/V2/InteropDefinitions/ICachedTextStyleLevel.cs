using Microsoft.Office.Interop.PowerPoint;
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
/// <summary>
/// Exposes one TextStyleLevel through Element. It gives the level's paragraph format and font, each
/// raw through TryGet or wrapped through a property, plus the level number as a nullable int.
/// </summary>
public interface ICachedTextStyleLevel {
    TextStyleLevel Element { get; }
    bool TryGetParagraphFormat(out ParagraphFormat value);
    ICachedParagraphFormat ParagraphFormat { get; }
    bool TryGetFont(out Font value);
    ICachedFont Font { get; }
    int? Level { get; }
}
