/*
 * Theme color scheme as sixteen named string slots: two dark/light pairs, six accents, two
 * hyperlink colors, and two text/background pairs.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema
{
    public class ColorScheme
    {
        public string Dark1 { get; set; }
        public string Light1 { get; set; }
        public string Dark2 { get; set; }
        public string Light2 { get; set; }
        public string Accent1 { get; set; }
        public string Accent2 { get; set; }
        public string Accent3 { get; set; }
        public string Accent4 { get; set; }
        public string Accent5 { get; set; }
        public string Accent6 { get; set; }
        public string Hyperlink { get; set; }
        public string FollowedHyperlink { get; set; }
        /// <summary>
        /// Text1/Background1 and Text2/Background2 are separate strings from Dark1/Light1 and
        /// Dark2/Light2; nothing here makes them equal.
        /// </summary>
        public string Text1 { get; set; }
        public string Background1 { get; set; }
        public string Text2 { get; set; }
        public string Background2 { get; set; }
    }
}
