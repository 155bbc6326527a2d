/*
 * Run formatting: a Font plus a language identifier string.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class RunFormat
{
    public Font Font { get; set; }

    public string LanguageID { get; set; }
}
