/*
 * Root of an extracted presentation: source location, slides, designs, notes master, properties,
 * tags, page setup, runtime state, sections, slide-show settings and fonts.
 */
using System.Collections.Generic;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class Presentation
{
    public PresentationSource Source { get; set; }

    public IList<Slide> Slides { get; set; }

    public IList<Design> Designs { get; set; }

    public IList<ExtraColor> ExtraColors { get; set; }

    public IList<Tag> Tags { get; set; }

    public Master NotesMaster { get; set; }

    /// <summary>
    /// Built-in and custom properties use the same DocumentProperty type in two separate lists.
    /// </summary>
    public IList<DocumentProperty> BuiltInDocumentProperties { get; set; }

    public IList<DocumentProperty> CustomDocumentProperties { get; set; }

    public PageSetup PageSetup { get; set; }

    public PresentationRuntime Runtime { get; set; }

    public IList<SlideSection> Sections { get; set; }

    public SlideShowSettings SlideShowSettings { get; set; }

    public IList<PresentationFont> Fonts { get; set; }
}
