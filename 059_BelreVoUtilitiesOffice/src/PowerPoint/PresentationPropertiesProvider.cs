/*
 * Exposes presentation properties through an interface by passing each call on to static helpers.
 * It covers the author hash, the open-presentation id and built-in document properties, and reads
 * the creation date as a typed built-in property.
 */
using BelreVo.Utilities.Office.OiRemote.PowerPoint.Helpers;
using BelreVo.Utilities.Office.PowerPoint.Interfaces;
using Microsoft.Office.Interop.PowerPoint;
using System;

namespace BelreVo.Utilities.Office.PowerPoint
{
    public class PresentationPropertiesProvider : IPresentationPropertiesProvider
    {
        public string GetAuthorHash(Presentation presentation)
        {
            return PresentationExtensions.GetAuthorHash(presentation);
        }

        public string GetOpenPresentationId(Presentation presentation)
        {
            return OpenPresentationIdHelper.GetOpenPresentationId(presentation);
        }

        public bool TryGetBuiltInPropertyValue<T>(Presentation presentation, string propertyName, out T value)
        {
            return PresentationExtensions.TryGetBuiltInPropertyValue<T>(presentation, propertyName, out value);
        }

        public DateTime GetCreationDate(Presentation presentation)
        {
            DateTime creationDate;
            // If "Creation Date" cannot be read as a DateTime, this returns default(DateTime),
            // which is DateTime.MinValue, instead of throwing, so callers should treat that value
            // as missing.
            if (!PresentationExtensions.TryGetBuiltInPropertyValue<DateTime>(presentation, "Creation Date", out creationDate))
            {
                return default;
            }

            return creationDate;
        }
    }
}
