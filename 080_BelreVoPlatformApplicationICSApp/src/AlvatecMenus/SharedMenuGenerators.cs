/*
 * Builds menu entries that the chart and series menus share: checkable period entries, annotation
 * entries grouped into nested submenus by their slash-separated category, an add-series tree of
 * submenus taken from the series hierarchy, and a "More Series..." entry that runs the series
 * lookup dialog. Each helper writes into the caller's MenuGenerator and pairs every OpenSubmenu
 * with a CloseSubmenu so the menu nesting stays balanced. Callers supply callbacks that add the
 * leaf entries, while these helpers only decide where each leaf goes.
 */
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.General.FetcherCache.TickerMetadata;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Model.Perquency;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Service;
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.Application.FdsChart;
using BelreVo.Platform.Application.ICS.Application.SeriesBrowser;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Linq;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.Services;
// Ignore Spelling: plotName

namespace BelreVo.Platform.Application.ICS.Application.AlvatecMenus
{
    static class SharedMenuGenerators
    {
        /// <summary>
        /// The periods the chart and series menus offer, in the enum's order (all but Start).
        /// </summary>
        public static readonly IEnumerable<Period> PeriodMenuOptions =
            Enum.GetValues(typeof(Period)).Cast<Period>().Where(period => period != Period.Start).ToList();

        /// <summary>
        /// Uses the period's display name as both label and tooltip, and shows the entry checked
        /// only when it matches currPeriod. A click ignores the menu info and passes this entry's
        /// period to OnSelect.
        /// </summary>
        public static MenuEntry GeneratePeriodMenuEntry(Period currPeriod, Period period, Action<Period> OnSelect)
        {
            return new MenuEntry(Globals.PeriodDataDictionary[period].DisplayName,
                Globals.PeriodDataDictionary[period].DisplayName,
                (FDSChartMenuInfo alvatecMenuInfo) =>
                {
                    OnSelect(period);
                },
                ToggleType.CanToggle,
                currPeriod == period ? IsToggled.On : IsToggled.Off);
        }

        /// <summary>
        /// Annotations arrive in dictionary enumeration order, and only consecutive annotations
        /// with a common category prefix share open submenus. For example, "A/B" then "A/C" opens A
        /// and B, then closes B and opens C.
        /// </summary>
        public static void AnnotationsMenuHelper(MenuGenerator generator, IEnumerable<int> selectedAnnotations,
    IDictionary<int, string> annotations, Action<MenuGenerator, IEnumerable<int>, int> AppendInAnnotationEntry, FrequencySetting currentFrequency)
        {
            // Returning here leaves the generator untouched, so no submenu is opened for a
            // frequency that has no annotations.
            if (!FrequencyUtils.SupportsAnnotations(currentFrequency)) return;

            var selAnnot = selectedAnnotations;
            // Holds the path of currently open submenus with the innermost on top, so its depth
            // always equals the number of unclosed OpenSubmenu calls.
            var submenuStack = new Stack<string>();
            var objectCount = 0;
            foreach (var mapping in annotations)
            {
                var key = mapping.Key;
                var category = mapping.Value;
                var catPath = category.Split('/');
                // A Stack enumerates from the top, so reversing it gives the root-first order that
                // Split produced for catPath.
                var stkPath = submenuStack.Reverse().ToArray();
                var commonIndex = 0;
                for (; commonIndex < catPath.Length && commonIndex < stkPath.Length; commonIndex++)
                {
                    if (catPath[commonIndex] != stkPath[commonIndex])
                    {
                        break;
                    }
                }
                // Closes every open level below the shared prefix. With the stack at A,B and the
                // category "A/C", commonIndex is 1, so only B is closed.
                objectCount = submenuStack.Count - commonIndex;
                for (var i = 0; i < objectCount; i++)
                {
                    submenuStack.Pop();
                    generator.CloseSubmenu();
                }

                // Split of an empty category yields one empty element that differs from any open
                // name, so every submenu has already been closed and the entry is placed at the
                // top level.
                if (!string.IsNullOrEmpty(category))
                {
                    objectCount = catPath.Length - commonIndex;
                    for (var i = 0; i < objectCount; i++)
                    {
                        submenuStack.Push(catPath[commonIndex + i]);
                        generator.OpenSubmenu(catPath[commonIndex + i], catPath[commonIndex + i]);
                    }
                }

                // Records the current depth so the final loop can close whatever the last
                // annotation left open. This stays 0 when annotations is empty.
                objectCount = submenuStack.Count;
                AppendInAnnotationEntry(generator, selAnnot, key);
            }

            // After "A/C" the stack holds A and C, so two CloseSubmenu calls end the menu at the
            // top level.
            while (objectCount-- > 0)
            {
                generator.CloseSubmenu();
            }
        }

        /// <summary>
        /// Returns one file path only when annotId is not yet selected, the annotation is an OFDB
        /// one, the open dialog is not cancelled and the chosen path is non-empty. In every other
        /// case, including an already selected annotation, the list is empty.
        /// </summary>
        public static List<string> GetAnnotationArgs(int annotId, IEnumerable<int> selectedAnnotations, IServiceProvider servProv)
        {
            var retVal = new List<string>();

            if (!selectedAnnotations.Contains(annotId))
            {
                // selecting a new annotation
                if (servProv.GetService<IStaticResourceManager>().AnnotationList.IsAnnotationOFDB(annotId))
                {
                    // OFDB requires a file path
                    var openFilePath = "";
                    var openFileDialog = servProv.GetService<IDialogServices>().LaunchOpenDialog(FileType.OFDB);

                    if (openFileDialog.Status != IcsServiceStatus.Cancel)
                    {
                        openFilePath = openFileDialog.FilePath.ToString();
                        if (!string.IsNullOrEmpty(openFilePath))
                        {
                            retVal.Add(openFilePath);
                        }
                    }
                }
            }

            return retVal;
        }

        /// <summary>
        /// Recursively populates a submenu of the add series menu.
        /// </summary>
        private static void PopulateAddSeriesSubMenu(
            SeriesSubmenu subMenu,
            SeriesSubset subSet,
            MenuGenerator generator,
            Action<MenuGenerator, SeriesBehaviorGroup> AppendInSeriesEntry,
            ISeriesLibrary seriesLibrary,
            FrequencySetting relevantFrequency
        )
        {
            // The queue is drained in insertion order, so items appear in the hierarchy's order.
            // Nested submenus are handled by recursion, not by adding them to this queue.
            var queue = new Queue<SeriesMenuNode>(subMenu.MenuItems);
            while (queue.Any())
            {
                var menuNode = queue.Dequeue();
                // A hidden node is skipped together with its whole subtree, because its children
                // are never visited.
                if (!SeriesHierarchy.ShouldShowItem(menuNode, subSet.SeriesIds, relevantFrequency))
                {
                    continue;
                }

                var submenu = menuNode as SeriesSubmenu;
                var item = menuNode as SeriesItem;
                if (submenu != null)
                {
                    generator.OpenSubmenu(submenu.Name, submenu.Name);
                    PopulateAddSeriesSubMenu(submenu, subSet, generator, AppendInSeriesEntry, seriesLibrary, relevantFrequency);
                    generator.CloseSubmenu();
                }
                else if (item != null)
                {
                    SeriesBehaviorGroup seriesGroup;
                    if (!seriesLibrary.TryGetSeriesGroup(item.SeriesId, out seriesGroup))
                    {
                        // Every visible SeriesItem must resolve in the library, otherwise building
                        // the whole menu fails with this exception.
                        throw new ArgumentException("Series group not found");
                    }
                    AppendInSeriesEntry(generator, seriesGroup);
                }
            }
        }

        /// <summary>
        /// Opens one submenu for each root of the series hierarchy and fills it recursively. The
        /// roots themselves are not checked with ShouldShowItem, unlike the nodes beneath them.
        /// </summary>
        public static void AddSeriesMenuHelper(MenuGenerator generator, Action<MenuGenerator, SeriesBehaviorGroup> AppendInSeriesEntry, SeriesSubset subset, 
            IServiceProvider services, FrequencySetting relevantFreq)
        {
            var hierarchy = services.GetServiceOrThrow<SeriesHierarchy>();

            var seriesLibrary = services.GetServiceOrThrow<ISeriesLibrary>();
            foreach (var submenu in hierarchy.RootMenuOptions.Value)
            {
                generator.OpenSubmenu(submenu.Name, submenu.Name);
                PopulateAddSeriesSubMenu(submenu, subset, generator, AppendInSeriesEntry, seriesLibrary, relevantFreq);
                generator.CloseSubmenu();
            }
        }

        /// <summary>
        /// Adds a non-toggling entry whose click asks the chart proxy for an adapter for plotName.
        /// The handler below receives that adapter and does the dialog work.
        /// </summary>
        public static void SeriesLookupEntry(MenuGenerator generator, IDialogServices services, ChartProxy chartProxy, string plotName)
        {
            generator.AddEntry(new MenuEntry(@"More Series...", FdsChartResources.MoreSeries, (FDSChartMenuInfo alvatecMenu) =>
            {
                Action<ICS_Adapter> handler = (ICS_Adapter adapter) =>
                {
                    LogUsageUtilities.TryLogAsJsonValue(LogUsageUtilities.LogConstants.SeriesOps, () => new
                    {
                        operation = "rightClick"
                    });

                    var response = services.LaunchSeriesLookUpDialog(adapter);
                    if (response.Status == IcsServiceStatus.Success)
                    {
                        // The adapter returned by the dialog's JSON takes the place of the
                        // requested one, and it is this adapter that is sent back to the chart.
                        adapter = ICS_Adapter.FromJson(response.Value);
                        foreach (var controlData in adapter.DataItems)
                        {
                            // Series the dialog marks as new are passed on as updated, so the
                            // chart treats them as changes to the existing plot.
                            if (controlData.State == ICS_Adapter.Data.SeriesState.SS_NEW)
                            {
                                controlData.State = ICS_Adapter.Data.SeriesState.SS_UPDATED;
                            }
                        }

                        chartProxy.ProcessAdapterAsync(plotName, adapter); // Fire and forget
                    }
                };

                // Only a PriceChartProxy supplies a primary identifier. Any other proxy sends an
                // empty string.
                string primaryActiveIdentifier = String.Empty;

                var priceChartProxy = chartProxy as PriceChartProxy;
                if (priceChartProxy != null)
                {
                    primaryActiveIdentifier = priceChartProxy.PrimaryActiveIdentifier;
                }

                // The handler runs only when the proxy supplies the adapter, so logging and the
                // dialog happen after this call starts, not inside it.
                chartProxy.RequestAdapterAsync(plotName, primaryActiveIdentifier, handler);
            }, ToggleType.CannotToggle, IsToggled.Off));
        }
    }
}
