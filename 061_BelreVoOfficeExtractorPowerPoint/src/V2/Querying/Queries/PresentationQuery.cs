using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;

/// <summary>
/// Query controlling which presentation properties are returned.
/// </summary>
public class PresentationQuery : IQueryNode
{
    /// <summary>
    /// Gets or sets the presentation source query.
    /// </summary>
    public PresentationSourceQuery? Source { get; set; }

    /// <summary>
    /// Gets or sets runtime query.
    /// </summary>
    public PresentationRuntimeQuery? Runtime { get; set; }

    /// <summary>
    /// Gets or sets notes master query.
    /// </summary>
    public MasterQuery? NotesMaster { get; set; }

    /// <summary>
    /// Gets or sets page setup query.
    /// </summary>
    public PageSetupQuery? PageSetup { get; set; }

    /// <summary>
    /// Gets or sets the slide show settings query for the presentation.
    /// </summary>
    public SlideShowSettingsQuery? SlideShowSettings { get; set; }

    /// <summary>
    /// Gets or sets the tags query for the presentation.
    /// </summary>
    public TagsQuery? Tags { get; set; }

    /// <summary>
    /// Gets or sets the extra colors query for the presentation.
    /// </summary>
    public ExtraColorsQuery? ExtraColors { get; set; }

    /// <summary>
    /// Gets or sets the slides query for the presentation.
    /// </summary>
    public SlidesQuery? Slides { get; set; }

    /// <summary>
    /// Gets or sets the designs query for the presentation.
    /// </summary>
    public DesignsQuery? Designs { get; set; }

    /// <summary>
    /// Gets or sets the sections query for the presentation.
    /// </summary>
    public SectionQuery? Sections { get; set; }

    /// <summary>
    /// Gets or sets the built-in document properties query for the presentation.
    /// </summary>
    public DocumentPropertiesQuery? BuiltInDocumentProperties { get; set; }

    /// <summary>
    /// Gets or sets the presentation fonts query for the presentation.
    /// </summary>
    public PresentationFontsQuery? Fonts { get; set; }

    /// <summary>
    /// Gets or sets the custom document properties query for the presentation.
    /// </summary>
    public DocumentPropertiesQuery? CustomDocumentProperties { get; set; }

    /// <summary>
    /// Optional filter expression applied to results.
    /// </summary>
    [JsonProperty("$where")]
    public PresentationWhere? Where { get; set; }

    /// <summary>
    /// Captures unsupported JSON properties for later validation.
    /// </summary>
    [JsonExtensionData]
    public Dictionary<string, JToken>? UnknownProperties { get; set; }

    /// <summary>
    /// Order of the yielded children follows the property order above; a new query branch needs
    /// adding here too, or it is skipped when the children are walked.
    /// </summary>
    IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
    {
        if (Source != null)
        {
            yield return ("source", Source);
        }

        if (Runtime != null)
        {
            yield return ("runtime", Runtime);
        }

        if (NotesMaster != null)
        {
            yield return ("notesMaster", NotesMaster);
        }

        if (PageSetup != null)
        {
            yield return ("pageSetup", PageSetup);
        }

        if (SlideShowSettings != null)
        {
            yield return ("slideShowSettings", SlideShowSettings);
        }

        if (Tags != null)
        {
            yield return ("tags", Tags);
        }

        if (ExtraColors != null)
        {
            yield return ("extraColors", ExtraColors);
        }

        if (Slides != null)
        {
            yield return ("slides", Slides);
        }

        if (Designs != null)
        {
            yield return ("designs", Designs);
        }

        if (Sections != null)
        {
            yield return ("sections", Sections);
        }

        if (BuiltInDocumentProperties != null)
        {
            yield return ("builtInDocumentProperties", BuiltInDocumentProperties);
        }

        if (Fonts != null)
        {
            yield return ("fonts", Fonts);
        }

        // Built-in and custom document properties use the same query type under different keys.
        if (CustomDocumentProperties != null)
        {
            yield return ("customDocumentProperties", CustomDocumentProperties);
        }

        // The filter is yielded last, after every data branch.
        if (Where != null)
        {
            yield return ("$where", Where);
        }
    }
}
