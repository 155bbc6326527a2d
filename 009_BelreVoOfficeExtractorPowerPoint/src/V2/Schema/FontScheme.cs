/*
 * Theme fonts as six name strings: major and minor faces for Latin, East Asian and complex
 * scripts.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class FontScheme
{
    public string LatinMajorFont { get; set; }

    public string LatinMinorFont { get; set; }

    public string EastAsianMajorFont { get; set; }

    public string EastAsianMinorFont { get; set; }

    public string ComplexScriptMajorFont { get; set; }

    public string ComplexScriptMinorFont { get; set; }
}
