/*
 * Exposes the parts of a PowerPoint table background, namely fill, picture, reflection and shadow,
 * as navigations to the definitions that read each of them. No value is read here: each accessor
 * returns the COM sub-object, and its attribute names where reading goes next.
 */
using System.Diagnostics.CodeAnalysis;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Helpers;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using AliasO  = Microsoft.Office.Core;
using AliasPP = Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    [ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(TableBackground), typeof(TableBackgroundQuery))]
    public static class TableBackgroundDefinition
    {
        [InteropNavigation(typeof(FillFormatDefinition))]
        public static AliasPP.FillFormat Fill(AliasPP.TableBackground tb) => tb.Fill;

        [InteropNavigation(typeof(PictureFormatDefinition))]
        public static AliasPP.PictureFormat Picture(AliasPP.TableBackground tb) => tb.Picture;

        /// <summary>
        /// Reflection is typed from the Office core library, while the other three members use
        /// PowerPoint interop types, matching what TableBackground returns for each.
        /// </summary>
        [InteropNavigation(typeof(ReflectionFormatDefinition))]
        public static AliasO.ReflectionFormat Reflection(AliasPP.TableBackground tb) => tb.Reflection;

        [InteropNavigation(typeof(ShadowFormatDefinition))]
        public static AliasPP.ShadowFormat Shadow(AliasPP.TableBackground tb) => tb.Shadow;
    }
}
