namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters
{
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using Microsoft.Office.Core;

    /// <summary>
    /// A converter to convert between the InterOp and extractor document property formats
    /// </summary>
    internal static class DocumentPropertyEnumConverter
    {
        /// <summary>
        /// Converts an interop value for document property type to the extractor format
        /// </summary>
        /// <param name="interopType">The interop document property type</param>
        /// <returns>The extractor document property type</returns>
        internal static DocumentPropertyType ConvertDocumentPropertyType(MsoDocProperties interopType)
        {
            // Only the five scalar property types have cases; every other interop type falls
            // through to Unknown.
            switch (interopType)
            {
                case MsoDocProperties.msoPropertyTypeBoolean:
                    return DocumentPropertyType.Boolean;

                case MsoDocProperties.msoPropertyTypeDate:
                    return DocumentPropertyType.Date;

                case MsoDocProperties.msoPropertyTypeFloat:
                    return DocumentPropertyType.Float;

                case MsoDocProperties.msoPropertyTypeNumber:
                    return DocumentPropertyType.Number;

                case MsoDocProperties.msoPropertyTypeString:
                    return DocumentPropertyType.String;

                // Unknown covers any type without a case here, so a caller must not assume the
                // property value can be read as one of the five kinds above.
                default:
                    return DocumentPropertyType.Unknown;
            }
        }
    }
}
