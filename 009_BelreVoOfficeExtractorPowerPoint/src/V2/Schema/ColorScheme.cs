/*
 * A theme's twelve color slots, each a string: two dark and light pairs, six accents and two
 * hyperlink states. Master exposes one of these through its ColorScheme property.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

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
}
