/*
 * Reads run-level formatting from a text range: the language, converted by TextEnumConverter, and
 * the font, which is handed on to FontDefinition. The PowerPoint TextRange overload of LanguageID
 * returns null, while both kinds of range supply a font.
 */
using System.Diagnostics.CodeAnalysis;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Helpers;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using AliasO  = Microsoft.Office.Core;
using AliasPP = Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    [ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(RunFormat), typeof(RunFormatQuery))]
    public static class RunFormatDefinition
    {
        /// <summary>
        /// The language is read directly, without the SafeAccessor guard that
        /// TextFrameDefinition.LanguageID uses for the same property.
        /// </summary>
        public static string LanguageID(AliasO.TextRange2 r)     => TextEnumConverter.ConvertLanguageID(r.LanguageID);
        public static string LanguageID(AliasPP.TextRange r)     => null;

        [InteropNavigation(typeof(FontDefinition))]
        public static AliasO.Font2   Font(AliasO.TextRange2 r)   => r.Font;

        [InteropNavigation(typeof(FontDefinition))]
        public static AliasPP.Font Font(AliasPP.TextRange r)     => r.Font;
    }
}
