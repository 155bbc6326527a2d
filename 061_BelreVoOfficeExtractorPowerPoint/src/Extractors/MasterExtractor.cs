/*
 * Builds the schema Master from a PowerPoint master by filling five sections in turn: font scheme,
 * color scheme, text styles, custom layouts and master shapes. Each section has its own helper,
 * which checks DesignsFilterOptions and sets only its own property on the shared Master object,
 * leaving that property null when skipped. Passing no options extracts every section. Layouts are
 * filtered by name and then passed to CustomLayoutExtractor with the nested layout options. Master
 * shapes pass through MasterShapesFilterer before ShapeExtractor, and both paths carry the interop
 * master along for shape extraction.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering;
using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering.Enums;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors.Filtering;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using System.Collections.Generic;
using Microsoft.Office.Core;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors
{
    internal static class MasterExtractor
    {
        public static Master Extract(Microsoft.Office.Interop.PowerPoint.Master interopMaster, DesignsFilterOptions options = null)
        {
            if (interopMaster is null)
            {
                return null;
            }

            var master = new Master
            {
                Name = ComSafeAccessor.TryGet(() => interopMaster.Name),
            };

            ExtractFontScheme(master, interopMaster, options);
            ExtractColorScheme(master, interopMaster, options);
            ExtractTextStyles(master, interopMaster, options);
            ExtractCustomLayouts(master, interopMaster, options);
            ExtractMasterShapes(master, interopMaster, options);

            return master;
        }

        private static void ExtractFontScheme(Master master, Microsoft.Office.Interop.PowerPoint.Master interopMaster, DesignsFilterOptions options)
        {
            // With options null, options?.ShouldExtract yields null, !null is null, and ?? false
            // turns it into false, so the section is extracted. Only an explicit false from
            // ShouldExtract makes the helper return, and the same pattern gates every helper
            // below.
            if (!options?.ShouldExtract(DesignPropertyFilterType.FontSchema) ?? false)
            {
                return;
            }

            // If the scheme cannot be read, themeFontScheme is null and the ?. in each entry
            // short-circuits the whole chain, so FontScheme is still created but with null font
            // names.
            var themeFontScheme = ComSafeAccessor.TryGet(() => interopMaster.Theme.ThemeFontScheme);

            master.FontScheme = new FontScheme
            {
                LatinMajorFont = ComSafeAccessor.TryGet(() => themeFontScheme?.MajorFont.Item(MsoFontLanguageIndex.msoThemeLatin).Name),
                LatinMinorFont = ComSafeAccessor.TryGet(() => themeFontScheme?.MinorFont.Item(MsoFontLanguageIndex.msoThemeLatin).Name),
                EastAsianMajorFont = ComSafeAccessor.TryGet(() => themeFontScheme?.MajorFont.Item(MsoFontLanguageIndex.msoThemeEastAsian).Name),
                EastAsianMinorFont = ComSafeAccessor.TryGet(() => themeFontScheme?.MinorFont.Item(MsoFontLanguageIndex.msoThemeEastAsian).Name),
                ComplexScriptMajorFont = ComSafeAccessor.TryGet(() => themeFontScheme?.MajorFont.Item(MsoFontLanguageIndex.msoThemeComplexScript).Name),
                ComplexScriptMinorFont = ComSafeAccessor.TryGet(() => themeFontScheme?.MinorFont.Item(MsoFontLanguageIndex.msoThemeComplexScript).Name),
            };
        }

        private static void ExtractColorScheme(Master master, Microsoft.Office.Interop.PowerPoint.Master interopMaster, DesignsFilterOptions options)
        {
            if (!options?.ShouldExtract(DesignPropertyFilterType.ColorSchema) ?? false)
            {
                return;
            }

            master.ColorScheme = ColorExtractor.ExtractThemeColors(ComSafeAccessor.TryGet(() => interopMaster.Theme?.ThemeColorScheme));
        }

        private static void ExtractTextStyles(Master master, Microsoft.Office.Interop.PowerPoint.Master interopMaster, DesignsFilterOptions options)
        {
            if (!options?.ShouldExtract(DesignPropertyFilterType.TextStyles) ?? false)
            {
                return;
            }

            // Each style is read through its own accessor call and passed to TextStyleExtractor on
            // its own.
            master.TextStyles = new TextStyles
            {
                Title = TextStyleExtractor.Extract(ComSafeAccessor.TryGet(() => interopMaster.TextStyles[Microsoft.Office.Interop.PowerPoint.PpTextStyleType.ppTitleStyle])),
                Body = TextStyleExtractor.Extract(ComSafeAccessor.TryGet(() => interopMaster.TextStyles[Microsoft.Office.Interop.PowerPoint.PpTextStyleType.ppBodyStyle])),
                Default = TextStyleExtractor.Extract(ComSafeAccessor.TryGet(() => interopMaster.TextStyles[Microsoft.Office.Interop.PowerPoint.PpTextStyleType.ppDefaultStyle])),
            };
        }

        private static void ExtractCustomLayouts(Master master, Microsoft.Office.Interop.PowerPoint.Master interopMaster, DesignsFilterOptions options)
        {
            if (!options?.ShouldExtract(DesignPropertyFilterType.CustomLayouts) ?? false)
            {
                return;
            }

            var customLayoutsOptions = options?.CustomLayouts;
            var customLayouts = ComSafeAccessor.TryGet(() => interopMaster.CustomLayouts);

            // Without a layouts collection CustomLayouts stays null, which differs from the empty
            // list left when every layout is filtered out by name.
            if (customLayouts is null)
            {
                return;
            }

            master.CustomLayouts = new List<CustomLayout>();

            foreach (Microsoft.Office.Interop.PowerPoint.CustomLayout pptLayout in customLayouts)
            {
                var layoutName = ComSafeAccessor.TryGet(() => pptLayout.Name);

                // The layout name, possibly null, decides inclusion here. The same name is passed
                // on, so CustomLayoutExtractor does not read it again and can use it for shape
                // filtering.
                if (customLayoutsOptions is null || customLayoutsOptions.ShouldExtractLayout(layoutName))
                {
                    master.CustomLayouts.Add(CustomLayoutExtractor.Extract(pptLayout, interopMaster, layoutName, customLayoutsOptions));
                }
            }
        }

        private static void ExtractMasterShapes(Master master, Microsoft.Office.Interop.PowerPoint.Master interopMaster, DesignsFilterOptions options)
        {
            if (!options?.ShouldExtract(DesignPropertyFilterType.MasterShapes) ?? false)
            {
                return;
            }

            var masterShapes = ComSafeAccessor.TryGet(() => interopMaster.Shapes);

            if (masterShapes is null)
            {
                return;
            }

            master.Shapes = new List<Shape>();

            // options?.MasterShapes serves twice: first to choose which shapes are kept, then to
            // limit which properties ShapeExtractor reads from each one.
            foreach (var shape in MasterShapesFilterer.Filter(masterShapes, options?.MasterShapes))
            {
                master.Shapes.Add(ShapeExtractor.Extract(shape, interopMaster, propertiesFilter: options?.MasterShapes));
            }
        }
    }
}
