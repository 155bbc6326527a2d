/*
 * Theme font names, a major and minor pair for each of Latin, East Asian and complex script text.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema
{
   public class FontScheme
    {
        public string LatinMajorFont { get; set; }
        public string LatinMinorFont { get; set; }
        public string EastAsianMajorFont { get; set; }
        public string EastAsianMinorFont { get; set; }
        public string ComplexScriptMajorFont { get; set; }
        public string ComplexScriptMinorFont { get; set; }
    }
}
