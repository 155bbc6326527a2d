/*
 * Read-only slide description: title, category, source file, template name and a folder flag.
 */
namespace BelreVo.Utilities.Office.PowerPoint.Interfaces
{
    public interface ILinkedSlide
    {
        string Title { get; }
        string Category { get; }
        string SourceFile { get; }
        string TemplateName { get; }
        bool IsLocatedInDMTemplateFolder { get; }
    }
}
