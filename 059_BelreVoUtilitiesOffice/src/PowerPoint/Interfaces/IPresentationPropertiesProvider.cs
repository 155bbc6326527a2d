/*
 * Reads identifying data from a presentation: an id, a creation date, an author hash, and any
 * built-in property through a generic bool method with an out value.
 */
using Microsoft.Office.Interop.PowerPoint;
using System;

namespace BelreVo.Utilities.Office.PowerPoint.Interfaces
{
    public interface IPresentationPropertiesProvider
    {
        string GetOpenPresentationId(Presentation presentation);
        bool TryGetBuiltInPropertyValue<T>(Presentation presentation, string propertyName, out T value);
        DateTime GetCreationDate(Presentation presentation);
        string GetAuthorHash(Presentation presentation);
    }
}
