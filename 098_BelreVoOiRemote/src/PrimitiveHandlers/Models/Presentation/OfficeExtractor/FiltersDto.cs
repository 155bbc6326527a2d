/*
 * Root of the extractor filter tree: slides and designs take nested filters, while every other
 * top-level section, from notes master to slide-show settings, takes a plain include flag. The
 * root itself has no Include flag.
 */
namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation.OfficeExtractor
{
    public class FiltersDto
    {
        public SlidesFilterDto Slides { get; set; }

        public DesignsFilterDto Designs { get; set; }

        public BasicFilterDto NotesMaster { get; set; }

        public BasicFilterDto Source { get; set; }

        public BasicFilterDto ExtraColors { get; set; }

        public BasicFilterDto Tags { get; set; }

        public BasicFilterDto BuiltInDocumentProperties { get; set; }

        public BasicFilterDto CustomDocumentProperties { get; set; }

        public BasicFilterDto PageSetup { get; set; }

        public BasicFilterDto Runtime { get; set; }

        public BasicFilterDto Sections { get; set; }

        public BasicFilterDto SlideShowSettings { get; set; }
    }
}
