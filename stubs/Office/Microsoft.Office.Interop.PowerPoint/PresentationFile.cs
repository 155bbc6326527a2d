// Stands in for Office (PowerPoint): the stand-in's own file form of a presentation, an XML document of its
// design's name, slides, shapes (box, text, tags) and tags, written by SaveAs and SaveCopyAs and read by Presentations.Open.
// It is no .pptx: only this stand-in reads it.
using System.Globalization;
using System.Linq;
using System.Xml.Linq;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    internal static class PresentationFile
    {
        public static void Save(PresentationClass presentation, string path)
        {
            // Only the first design's name, each slide's layout and tags, and each shape's name,
            // type, box, text and tags are written; all other formatting is lost, unlike a
            // PowerPoint file.
            var root = new XElement("Presentation",
                new XAttribute("Design", presentation.DesignList.List[0].Name),
                presentation.Slides.Cast<SlideClass>().Select(slide => new XElement("Slide",
                    new XAttribute("Layout", (int)slide.Layout),
                    TagsOf(slide.Tags),
                    slide.Shapes.Cast<ShapeClass>().Select(shape => new XElement("Shape",
                        new XAttribute("Name", shape.Name),
                        new XAttribute("Type", (int)shape.Type),
                        new XAttribute("Left", shape.Left.ToString(CultureInfo.InvariantCulture)),
                        new XAttribute("Top", shape.Top.ToString(CultureInfo.InvariantCulture)),
                        new XAttribute("Width", shape.Width.ToString(CultureInfo.InvariantCulture)),
                        new XAttribute("Height", shape.Height.ToString(CultureInfo.InvariantCulture)),
                        shape.HasTextFrame == MsoTriState.msoTrue ? new XElement("Text", shape.TextFrame.TextRange.Text) : null,
                        TagsOf(shape.Tags))))));
            root.Save(path);
        }

        public static PresentationClass Load(ApplicationClass app, string path)
        {
            var root = XElement.Load(path);
            var presentation = new PresentationClass(app, System.IO.Path.GetFileName(path)) { FullName = System.IO.Path.GetFullPath(path) };
            // A file without a Design attribute gives the design and slide master the name Design
            // 1.
            presentation.DesignList.List[0].Name = presentation.SlideMaster.Name = (string)root.Attribute("Design") ?? "Design 1";
            foreach (var slideXml in root.Elements("Slide"))
            {
                var slide = (SlideClass)presentation.Slides.Add(presentation.Slides.Count + 1, (PpSlideLayout)(int)slideXml.Attribute("Layout"));
                ReadTags(slideXml, slide.Tags);
                foreach (var shapeXml in slideXml.Elements("Shape"))
                {
                    // Every shape is read back as a horizontal text box: the saved Type attribute
                    // is never read.
                    var shape = slide.Shapes.AddTextbox(MsoTextOrientation.msoTextOrientationHorizontal,
                        Float(shapeXml, "Left"), Float(shapeXml, "Top"), Float(shapeXml, "Width"), Float(shapeXml, "Height"));
                    shape.Name = (string)shapeXml.Attribute("Name");
                    shape.TextFrame.TextRange.Text = (string)shapeXml.Element("Text") ?? "";
                    ReadTags(shapeXml, shape.Tags);
                }
            }
            return presentation;
        }

        private static XElement TagsOf(Tags tags)
        {
            return new XElement("Tags", Enumerable.Range(1, tags.Count).Select(i => new XElement("Tag", new XAttribute("Name", tags.Name(i)), tags.Value(i))));
        }

        private static void ReadTags(XElement owner, Tags tags)
        {
            foreach (var tag in owner.Element("Tags")?.Elements("Tag") ?? Enumerable.Empty<XElement>())
                tags.Add((string)tag.Attribute("Name"), tag.Value);
        }

        private static float Float(XElement element, string name)
        {
            // Boxes are written and read with the invariant culture, so a file round-trips under
            // any locale's decimal separator.
            return float.Parse((string)element.Attribute(name), CultureInfo.InvariantCulture);
        }
    }
}
