using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Helpers;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;
using Schema = BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;

/// <summary>
/// /Presentation class with the purpose of accessing the presentation related fields from the office interop and abstract the data via modules.
/// </summary>
[ExcludeFromCodeCoverage]
[InteropDefinition(typeof(Schema.Presentation), typeof(PresentationQuery))]
public static class PresentationDefinition
{
    /// <summary>
    /// Gets the collection of Tag objects and encapsulate the results in TagEntry objects.
    /// </summary>
    /// <param name="p">Microsoft.Office.Interop.PowerPoint.Presentation </param>
    /// <returns>TagEntry objects with the result of the tags</returns>
    [InteropCollection(typeof(TagDefinition))]
    public static IEnumerable<TagEntry> Tags(Presentation p)
    {
        // A failed read of the tag collection or its count ends the sequence empty instead of
        // throwing, so a broken presentation yields no tags rather than aborting the query.
        if (!SafeAccessor.TryGet<Tags>(() => p.Tags, out var tags)) yield break;
        if (!SafeAccessor.TryGet<int?>(() => tags.Count, out var count)) yield break;

        // Tags are read by 1-based position, so a count of 3 reads indices 1, 2 and 3; starting at
        // 0 would make the first call fail.
        for (var i = 1; i <= count; i++) // NOTE: this is a 1-indexed collection!
        {
            // The loop variable is copied so each lambda captures its own index rather than a
            // shared variable.
            var idx = i;
            // A tag whose name cannot be read is skipped entirely, but a failed value read still
            // yields the entry with whatever TryGet left in value.
            if (SafeAccessor.TryGet<string>(() => tags.Name(idx), out var key))
            {
                SafeAccessor.TryGet<string>(() => tags.Value(idx), out var value);
                // Keys are upper-cased invariantly so lookups do not depend on the casing or
                // culture of the running office process.
                yield return new TagEntry(key.ToUpperInvariant(), value);
            }
        }
    }

    /// <summary>
    /// Gets the object that points to the source presentation source is located.
    /// </summary>
    /// <param name="p">Microsoft.Office.Interop.PowerPoint.Presentation</param>
    /// <returns>Microsoft.Office.Interop.PowerPoint.Presentation</returns>
    [InteropNavigation(typeof(PresentationSourceDefinition))]
    public static Presentation Source(Presentation p)
    {
        // Returns the same presentation so that source fields are grouped under their own
        // definition without another interop call.
        return p;
    }

    /// <summary>
    /// Gets the collection of ExtraColor objects and encapsulate the results in ExtraColorEntry objects.
    /// </summary>
    /// <param name="p">Microsoft.Office.Interop.PowerPoint.Presentation </param>
    /// <returns>ExtraColorEntry objects with the result of the ExtraColors</returns>
    [InteropCollection(typeof(ExtraColorDefinition))]
    public static IEnumerable<ExtraColorEntry> ExtraColors(Presentation p)
    {
        if (!SafeAccessor.TryGet<Microsoft.Office.Interop.PowerPoint.ExtraColors>(() => p.ExtraColors, out var extraColors)) yield break;
        if (!SafeAccessor.TryGet<int?>(() => extraColors.Count, out var count)) yield break;
        for (var i = 1; i <= count; i++)
        {
            var idx = i;
            // Each extra colour is an OLE colour integer; a slot that fails to read is skipped and
            // the rest continue.
            if (SafeAccessor.TryGet<int>(() => extraColors[idx], out var ole))
            {
                yield return new ExtraColorEntry(ole);
            }
        }
    }

    /// <summary>
    /// Gets the object that points to the runtime data of the presentation.
    /// </summary>
    /// <param name="p">Microsoft.Office.Interop.PowerPoint.Presentation</param>
    /// <returns>Microsoft.Office.Interop.PowerPoint.Presentation</returns>
    [InteropNavigation(typeof(PresentationRuntimeDefinition))]
    public static Presentation Runtime(Presentation p)
    {
        // Returns the same presentation so runtime-only fields live under a separate definition.
        return p;
    }

    /// <summary>
    /// Gets the collection of Slide objects.
    /// </summary>
    /// <param name="p">Microsoft.Office.Interop.PowerPoint.Presentation </param>
    /// <returns>Array of Microsoft.Office.Interop.PowerPoint.Slide* with the result of the Slides</returns>
    [InteropCollection(typeof(SlideDefinition), PassIndex = "index")]
    public static IEnumerable<Slide> Slides(Presentation p)
    {
        // Slides are enumerated with foreach instead of by count, and null items are filtered out
        // before yielding.
        if (!SafeAccessor.TryGet<Slides>(() => p.Slides, out var slides)) yield break;

        foreach (Slide? slide in slides)
            if (slide is not null)
                yield return slide;
    }

    /// <summary>
    /// Gets the collection of Design objects.
    /// </summary>
    /// <param name="p">Microsoft.Office.Interop.PowerPoint.Presentation </param>
    /// <returns>Array of Microsoft.Office.Interop.PowerPoint.Design* with the result of the Designs</returns>
    [InteropCollection(typeof(DesignDefinition))]
    public static IEnumerable<Design> Designs(Presentation p)
    {
        if (!SafeAccessor.TryGet<Designs>(() => p.Designs, out var designs)) yield break;

        foreach (Design? design in designs)
            if (design is not null)
                yield return design;
    }

    /// <summary>
    /// Gets the object that points to the master note.
    /// </summary>
    /// <param name="p">Microsoft.Office.Interop.PowerPoint.Presentation</param>
    /// <returns>Microsoft.Office.Interop.PowerPoint.Master</returns>
    [InteropNavigation(typeof(MasterDefinition))]
    public static Master NotesMaster(Presentation p)
    {
        // Read directly without SafeAccessor, so a failure here propagates to the caller.
        return p.NotesMaster;
    }

    /// <summary>
    /// Gets the PageSetup object.
    /// </summary>
    /// <param name="p">Microsoft.Office.Interop.PowerPoint.Presentation</param>
    /// <returns>Microsoft.Office.Interop.PowerPoint.PageSetup</returns>
    [InteropNavigation(typeof(PageSetupDefinition))]
    public static PageSetup PageSetup(Presentation p)
    {
        return p.PageSetup;
    }

    /// <summary>
    /// Gets the SlideShowSettings object.
    /// </summary>
    /// <param name="p">Microsoft.Office.Interop.PowerPoint.Presentation</param>
    /// <returns>Microsoft.Office.Interop.PowerPoint.SlideShowSettings</returns>
    [InteropNavigation(typeof(SlideShowSettingsDefinition))]
    public static SlideShowSettings SlideShowSettings(Presentation p)
    {
        return p.SlideShowSettings;
    }

    /// <summary>
    /// Gets the collection of Section objects and encapsulate the results in SectionProxy objects.
    /// </summary>
    /// <param name="p">Microsoft.Office.Interop.PowerPoint.Presentation </param>
    /// <returns>SectionProxy objects with the result of the sections</returns>
    [InteropCollection(typeof(SectionDefinition))]
    public static IEnumerable<SectionProxy> Sections(Presentation p)
    {
        // Only the section collection itself is guarded; Count and each proxy are not read through
        // SafeAccessor here.
        if (!SafeAccessor.TryGet<SectionProperties>(() => p.SectionProperties, out var sp)) yield break;

        // Sections are addressed by 0-based position, unlike the other collections here;
        // SectionProxy receives that raw index.
        for (var i = 0; i < sp.Count; i++) // NOTE: this is a zero-indexed collection!
        {
            yield return new SectionProxy(sp, i);
        }
    }

    /// <summary>
    /// Gets the collection of built-in Document Properties objects and encapsulate the results in DocumentPropertyEntry objects.
    /// </summary>
    /// <param name="p">Microsoft.Office.Interop.PowerPoint.Presentation </param>
    /// <returns>DocumentPropertyEntry objects with the result of the built-in DocumentProperties</returns>
    [InteropCollection(typeof(DocumentPropertyDefinition))]
    public static IEnumerable<DocumentPropertyEntry> BuiltInDocumentProperties(Presentation p)
    {
        // The property collection is cast with as, so an object of another type yields null.
        if (!SafeAccessor.TryGet<DocumentProperties>(() => p.BuiltInDocumentProperties as DocumentProperties, out var props))
            yield break;

        foreach (var prop in IterateDocumentProperties(props))
            yield return prop;
    }

    /// <summary>
    /// Gets the collection of Font objects.
    /// </summary>
    /// <param name="p">Microsoft.Office.Interop.PowerPoint.Presentation </param>
    /// <returns>Array of Microsoft.Office.Interop.PowerPoint.Font* with the result of the Fonts</returns>
    [InteropCollection(typeof(PresentationFontDefinition))]
    public static IEnumerable<Font> Fonts(Presentation p)
    {
        // Fonts are read by 1-based index; an unreadable font is skipped without ending the
        // sequence.
        if (!SafeAccessor.TryGet<Fonts>(() => p.Fonts, out var fonts)) yield break;
        if (!SafeAccessor.TryGet<int?>(() => fonts.Count, out var count)) yield break;
        for (var i = 1; i <= count; i++)
        {
            var idx = i;
            if (SafeAccessor.TryGet<Font>(() => fonts[idx], out var font))
            {
                yield return font;
            }
        }
    }

    /// <summary>
    /// Gets the collection of Document Properties custom objects and encapsulate the results in DocumentPropertyEntry objects.
    /// </summary>
    /// <param name="p">Microsoft.Office.Interop.PowerPoint.Presentation </param>
    /// <returns>DocumentPropertyEntry objects with the result of the custom DocumentProperties</returns>
    [InteropCollection(typeof(DocumentPropertyDefinition))]
    public static IEnumerable<DocumentPropertyEntry> CustomDocumentProperties(Presentation p)
    {
        if (!SafeAccessor.TryGet<DocumentProperties>(() => p.CustomDocumentProperties as DocumentProperties, out var props))
            yield break;

        foreach (var prop in IterateDocumentProperties(props))
            yield return prop;
    }

    /// <summary>
    /// Shared by built-in and custom properties. An entry is yielded only if both the item and its
    /// name can be read; type and value are optional.
    /// </summary>
    private static IEnumerable<DocumentPropertyEntry> IterateDocumentProperties(DocumentProperties props)
    {
        if (!SafeAccessor.TryGet<int?>(() => props.Count, out var count)) yield break;

        for (var i = 1; i <= count; i++) // NOTE: 1-indexed collection
        {
            var idx = i;
            if (!SafeAccessor.TryGet<DocumentProperty>(() => props[idx], out var prop)) continue;
            if (!SafeAccessor.TryGet<string>(() => prop.Name, out var name)) continue;

            // Type and value reads may fail independently; a failed type becomes the default
            // converted type rather than skipping the property.
            SafeAccessor.TryGet<MsoDocProperties?>(() => prop.Type, out var otype);
            SafeAccessor.TryGet<dynamic?>(() => prop.Value, out var val);

            // otype is nullable, so the converter is only called when a type was actually read.
            var type = otype is null ? default : DocumentPropertyEnumConverter.ConvertDocumentPropertyType(otype.Value);

            // Names are upper-cased invariantly, matching the tag keys, so property lookups ignore
            // case.
            yield return new DocumentPropertyEntry(name.ToUpperInvariant(), type, val);
        }
    }
}
