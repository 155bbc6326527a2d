// Stand-in for the SharpVectors SVG library (not served; an SVG renderer, not rebuilt): the markup
// extension that turns an SVG file into a WPF drawing. It renders nothing, so it provides no
// image, which its caller (080's SvgHelperFunctions) logs and treats as a missing picture.
namespace SharpVectors.Converters
{
    using System;
    using System.Windows.Markup;

    public class SvgImageExtension : MarkupExtension
    {
        public SvgImageExtension(string uriSource)
        {
            UriSource = uriSource;
        }

        public string UriSource { get; }

        public override object ProvideValue(IServiceProvider serviceProvider)
        {
            return null;
        }
    }
}
