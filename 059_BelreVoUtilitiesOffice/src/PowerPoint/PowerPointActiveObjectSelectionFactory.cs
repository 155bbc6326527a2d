/*
 * Gathers the active fields, charts, linked items and linked slides of a PowerPoint presentation
 * into one list of IActiveObjectSelection, taken either from the current selection or from the
 * whole presentation. Active fields come from posting a COI event through the director and reading
 * parallel result arrays back from it. Charts and linked items come from walking shapes and
 * recursing into groups, and linked slides come from slide tags. Many helpers catch and log their
 * own exceptions and return an empty list, so a failing source usually yields fewer objects
 * instead of an exception. A second class wraps one collected object as an Office selection whose
 * type is mapped from the object's own type.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Interop.AtlasLogging;
using BelreVo.Interop.AtlasResourceHelper;
using BelreVo.Interop.CoiDirector;
using BelreVo.Interop.CoiEvent;
using BelreVo.Utilities.Atlas;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;
using Shape = Microsoft.Office.Interop.PowerPoint.Shape;
using ShapeRange = Microsoft.Office.Interop.PowerPoint.ShapeRange;
using Slide = Microsoft.Office.Interop.PowerPoint.Slide;
using SlideRange = Microsoft.Office.Interop.PowerPoint.SlideRange;
using TextRange = Microsoft.Office.Interop.PowerPoint.TextRange;

namespace BelreVo.Utilities.Office.PowerPoint
{
    /// <summary>
    /// Collects objects that were selected by user in PowerPoint to be processed by various commands.
    /// </summary>
    public class PowerPointActiveObjectSelectionFactory
    {
        #region Fields

        /// <summary>
        /// Shared static state passed unchanged to every linked-item lookup; whatever instance is
        /// assigned last serves all callers of this class.
        /// </summary>
        public static ILinkedItemProvider DMPresLinkAssembly;

        #endregion

        #region Public functions

        /// <summary>
        /// Gets all the active field/graphs from the selected part of the presentation.
        /// </summary>
        /// <param name="coiDirector">COI director pointer to post event to officecpp demultiplexer</param>
        /// <param name="pptApplication">PPT application object</param>
        public static List<IActiveObjectSelection> GetActiveObjectsFromSelection(ICoiDirectorInternal coiDirector,
            PowerPointApplication pptApplication, PowerPointSelectionInfoBase selectionInfo)
        {
            // Each source looks at the selection differently: linked slides are only added when
            // the selection is a slide range, charts only for slide or shape ranges, and active
            // fields ignore selectionInfo and rely on the director's own notion of the selection.
            return SortTogether(GetActiveFieldsFromSelection(coiDirector, pptApplication),
                GetActiveGraphsFromSelection(selectionInfo, pptApplication),
                GetLinkedItemsFromSelection(selectionInfo, pptApplication),
                GetLinkedSlideFromTopSlide(selectionInfo.Type, pptApplication));
        }

        /// <summary>
        /// Gets All the active field/graphs from the presentation.
        /// </summary>
        /// <param name="coiDirector">COI director pointer to post event to officecpp demultiplexer</param>
        /// <param name="pptApplication">PPT application object</param>
        public static List<IActiveObjectSelection> GetAllActiveObjects(ICoiDirectorInternal coiDirector,
            PowerPointApplication pptApplication)
        {
            // Despite the name, the linked-item and chart sources here only scan the slide at
            // TopSlide; only active fields and linked slides cover every slide.
            return SortTogether(GetAllActiveFields(coiDirector, pptApplication),
                GetAllActiveGraphs(pptApplication),
                GetAllLinkedItems(pptApplication),
                GetAllLinkedSlides(pptApplication));
        }

        #endregion

        #region Private functions

        /// <summary>
        /// Merges the four typed lists into one list of the common interface and orders it by
        /// Index, then Top, then Left, then Type.
        /// </summary>
        private static List<IActiveObjectSelection> SortTogether(List<ActiveFieldSelection> activeFieldSelection,
            List<ActiveGraphSelection> activeGraphSelection,
            List<PowerPointLinkedItemSelection> linkedItemSelection,
            List<LinkedSlideSelection> linkedSlideSelection)
        {
            List<IActiveObjectSelection> combinedList = new List<IActiveObjectSelection>();

            // GetActiveFields returns null when it fails, so every list is null-checked and a
            // missing one simply contributes nothing.
            if (activeFieldSelection != null)
            {
                combinedList.AddRange(activeFieldSelection);
            }

            if (activeGraphSelection != null)
            {
                combinedList.AddRange(activeGraphSelection);
            }

            if (linkedItemSelection != null)
            {
                combinedList.AddRange(linkedItemSelection);
            }

            if (linkedSlideSelection != null)
            {
                combinedList.AddRange(linkedSlideSelection);
            }

            // Example: two objects with Index 2, one at Top 50 and one at Top 10, sort the Top 10
            // one first; Left and Type only break exact ties. List.Sort is not stable, so objects
            // equal on all four keys may come out in any order.
            combinedList.Sort((IActiveObjectSelection a, IActiveObjectSelection b) =>
            {
                int num = a.Index.CompareTo(b.Index);
                if (num != 0)
                {
                    return num;
                }

                num = a.Top.CompareTo(b.Top);
                if (num != 0)
                {
                    return num;
                }

                num = a.Left.CompareTo(b.Left);
                if (num != 0)
                {
                    return num;
                }

                return a.Type.CompareTo(b.Type);
            });
            return combinedList;
        }

        #region Get active Linked Items

        private static List<PowerPointLinkedItemSelection> GetAllLinkedItems(PowerPointApplication pptApplication)
        {
            // Only the top slide is scanned here, not every slide of the presentation.
            List<PowerPointLinkedItemSelection> linkedItems = GetLinkedItemsFromTopSlide(pptApplication);
            // Orders the linked items by Index before they are merged and sorted again in
            // SortTogether.
            linkedItems.Sort((x, y) => x.Index.CompareTo(y.Index));
            return linkedItems;
        }

        /// <summary>
        /// Picks a strategy by selection type: a slide range scans all shapes of the top slide, a
        /// shape range scans the selected shapes, and a text range keeps only linked items marked
        /// as selected inside the shape that holds the text. Any other type gives an empty list.
        /// </summary>
        public static List<PowerPointLinkedItemSelection> GetLinkedItemsFromSelection(
            PowerPointSelectionInfoBase selectionInfo, PowerPointApplication pptApplication)
        {
            List<PowerPointLinkedItemSelection> linkedItems = new List<PowerPointLinkedItemSelection>();
            try
            {
                switch (selectionInfo.Type)
                {
                    case OfficeSelectionType.PowerPointSlideRange:
                        linkedItems.AddRange(GetLinkedItemsFromTopSlide(pptApplication));
                        break;

                    case OfficeSelectionType.PowerPointShapeRange:
                        linkedItems.AddRange(GetLinkedItemsFromShapeRange(selectionInfo.SelectedObject as ShapeRange,
                            pptApplication));
                        break;

                    case OfficeSelectionType.PowerPointTextRange:
                        linkedItems.AddRange(GetLinkedItemsFromTextRange(selectionInfo.PowerPointSelection,
                            pptApplication));
                        break;
                }
            }
            catch (Exception e)
            {
                // Errors, including a failed cast of SelectedObject, are logged and whatever was
                // gathered so far is returned.
                OfficeLogger.Error(e);
            }

            return linkedItems;
        }

        private static List<PowerPointLinkedItemSelection> GetLinkedItemsFromTextRange(Selection selection,
            PowerPointApplication pptApplication)
        {
            List<PowerPointLinkedItemSelection> linkedItems = new List<PowerPointLinkedItemSelection>();

            try
            {
                // Both checks throw only to reach the shared catch below, which logs and returns
                // the empty list.
                if (selection.TextRange == null)
                {
                    throw new ApplicationException("Failed to get text range from the selection.");
                }

                // COM collections are 1-based, so this takes the first shape of the selection, the
                // one that holds the selected text.
                Shape parentShape = selection.ShapeRange[1];
                if (parentShape == null)
                {
                    throw new ApplicationException("Failed to get shape from the selection.");
                }

                foreach (PowerPointLinkedItemSelection item in GetLinkedItemsFromShape(parentShape, pptApplication))
                {
                    // The shape may carry several linked items; only the ones reported as selected
                    // by the text cursor or highlight are kept.
                    if (item.IsSelected)
                    {
                        linkedItems.Add(item);
                    }
                }
            }
            catch (Exception e)
            {
                OfficeLogger.Error(e);
            }

            return linkedItems;
        }

        private static List<PowerPointLinkedItemSelection> GetLinkedItemsFromTopSlide(PowerPointApplication pptApplication)
        {
            List<PowerPointLinkedItemSelection> linkedItems = new List<PowerPointLinkedItemSelection>();
            try
            {
                // TopSlide is used directly as the index into Slides, so it must be a valid
                // 1-based slide index or the call throws and the error is logged.
                Slide slide = pptApplication.ActivePresentation.Slides[pptApplication.TopSlide];
                if (slide != null)
                {
                    linkedItems.AddRange(GetLinkedItemsFromShapeRange(slide.Shapes.Range(), pptApplication));
                }
            }
            catch (Exception e)
            {
                OfficeLogger.Error(e);
            }

            return linkedItems;
        }

        private static List<PowerPointLinkedItemSelection> GetLinkedItemsFromShapeRange(ShapeRange shapeRange,
            PowerPointApplication pptApplication)
        {
            List<PowerPointLinkedItemSelection> linkedItems = new List<PowerPointLinkedItemSelection>();
            try
            {
                // A shape tagged as a linked item is handled as a whole and its children are not
                // searched; only untagged groups are recursed into, so linked items inside groups
                // are found at any depth.
                foreach (Shape shape in shapeRange)
                {
                    if (PowerPointLinkedItemSelection.IsTaggedAsLinkedItem(shape))
                    {
                        linkedItems.AddRange(GetLinkedItemsFromShape(shape, pptApplication));
                    }
                    else
                    {
                        if (shape.Type == MsoShapeType.msoGroup)
                        {
                            linkedItems.AddRange(GetLinkedItemsFromShapeRange(shape.GroupItems.Range(), pptApplication));
                        }
                    }
                }
            }
            catch (Exception e)
            {
                OfficeLogger.Error(e);
            }

            return linkedItems;
        }

        private static List<PowerPointLinkedItemSelection> GetLinkedItemsFromShape(Shape shape,
            PowerPointApplication pptApplication)
        {
            List<PowerPointLinkedItemSelection> linkedItems = new List<PowerPointLinkedItemSelection>();
            try
            {
                // Any failure inside the lookup for one shape is logged and that shape contributes
                // nothing, so the remaining shapes are still scanned.
                linkedItems.AddRange(PowerPointLinkedItemSelection.GetLinkedItemSelections(shape, pptApplication,
                    DMPresLinkAssembly));
            }
            catch (Exception e)
            {
                OfficeLogger.Error(e);
            }

            return linkedItems;
        }

        #endregion

        #region Get active Linked Slide

        private static List<LinkedSlideSelection> GetAllLinkedSlides(PowerPointApplication pptApplication)
        {
            List<LinkedSlideSelection> linkedSlideSelections = new List<LinkedSlideSelection>();
            try
            {
                // Slides is enumerated as plain objects; anything that does not cast to Slide is
                // logged and skipped instead of aborting the loop.
                foreach (var item in pptApplication.ActivePresentation.Slides)
                {
                    Slide slide = item as Slide;
                    if (slide == null)
                    {
                        OfficeLogger.Error("Item from Slides collection isn't of slide type.");
                        continue;
                    }

                    var linkedSlideSelection = GetLinkedSlide(slide);
                    if (linkedSlideSelection != null)
                    {
                        linkedSlideSelections.Add(linkedSlideSelection);
                    }
                }
            }
            catch (Exception e)
            {
                OfficeLogger.Error(e);
            }

            return linkedSlideSelections;
        }

        public static List<LinkedSlideSelection> GetLinkedSlideFromTopSlide(OfficeSelectionType selectionType,
            PowerPointApplication pptApplication)
        {
            List<LinkedSlideSelection> linkedSlideSelections = new List<LinkedSlideSelection>();
            try
            {
                // Linked slides are only reported when whole slides are selected; shape or text
                // selections give an empty list.
                if (selectionType == OfficeSelectionType.PowerPointSlideRange)
                {
                    var linkedSlideSelection = GetLinkedSlide(pptApplication.ActivePresentation.Slides[pptApplication.TopSlide]);
                    if (linkedSlideSelection != null)
                    {
                        linkedSlideSelections.Add(linkedSlideSelection);
                    }
                }
            }
            catch (Exception e)
            {
                OfficeLogger.Error(e);
            }

            return linkedSlideSelections;
        }

        /// <summary>
        /// Returns null both for an untagged slide and when tag reading throws, so callers must
        /// null-check before adding.
        /// </summary>
        private static LinkedSlideSelection GetLinkedSlide(Slide slide)
        {
            try
            {
                if (LinkedSlideSelection.IsTaggedAsLinkedSlide(slide))
                {
                    return new LinkedSlideSelection(slide);
                }

                return null;
            }
            catch (Exception e)
            {
                OfficeLogger.Error(e);
                return null;
            }
        }

        #endregion

        #region Get active Fields

        public static List<ActiveFieldSelection> GetActiveFieldsFromSelection(ICoiDirectorInternal coiDirector,
            PowerPointApplication pptApp)
        {
            return GetActiveFields(coiDirector, pptApp, false);
        }

        internal static List<ActiveFieldSelection> GetAllActiveFields(ICoiDirectorInternal coiDirector,
            PowerPointApplication pptApp)
        {
            return GetActiveFields(coiDirector, pptApp, true);
        }

        /// <summary>
        /// Asks the director for active field data via a COI event and turns the parallel arrays it
        /// fills in into ActiveFieldSelection objects. Returns an empty list when there is no
        /// active presentation or the event cannot be created, and null for any other exception,
        /// which is swallowed without logging.
        /// </summary>
        private static List<ActiveFieldSelection> GetActiveFields(ICoiDirectorInternal coiDirector,
            PowerPointApplication pptApp,
            bool searchEntirePresentation)
        {
            try
            {
                if (!pptApp.HasActivePresentation)
                {
                    return new List<ActiveFieldSelection>();
                }

                HashSet<string> activeFieldSelectionGroup = new HashSet<string>();
                var activeFieldEvent =
                    BelreVo.Utilities.Atlas.CoCreateInstanceInProc.Create<ICoiEvent>(
                        typeof(CoiEventImplClass).GUID);
                List<ActiveFieldSelection> activeFieldInfo = new List<ActiveFieldSelection>();
                // A null event means the in-process COM object could not be created; the
                // still-empty list is returned at the end.
                if (activeFieldEvent != null)
                {
                    activeFieldEvent.ActionID = "AF.PPTGetAFInfo";
                    // ALLDFS is true when the whole presentation is searched and false when only
                    // the selection is.
                    activeFieldEvent.SetProperty("ALLDFS", searchEntirePresentation);
                    coiDirector.PostCoiEvent(activeFieldEvent);
                    // The properties are read straight after PostCoiEvent returns, so the results
                    // are expected on this same event object by then. A RESULT of false leaves the
                    // list empty.
                    if ((bool)activeFieldEvent.GetProperty("RESULT"))
                    {
                        string[] errors = activeFieldEvent.GetProperty("ERRORS") as string[];
                        string[] formats = activeFieldEvent.GetProperty("FORMATS") as string[];
                        string[] formulas = activeFieldEvent.GetProperty("FORMULAS") as string[];
                        string[] guids = activeFieldEvent.GetProperty("GUIDS") as string[];
                        string[] values = activeFieldEvent.GetProperty("VALUES") as string[];
                        int[] slideNumbers = activeFieldEvent.GetProperty("SLIDENUMBERS") as int[];
                        object[] bounds = activeFieldEvent.GetProperty("BOUNDS") as object[];
                        object[] textRangesComObjects = activeFieldEvent.GetProperty("TEXTRANGES") as object[];
                        try
                        {
                            // guids drives the loop and the other arrays are indexed with the same
                            // i, so they must be at least as long; if one is shorter, the
                            // IndexOutOfRangeException handler throws away everything gathered and
                            // returns an empty list.
                            for (int i = 0; i < guids.Length; i++)
                            {
                                // Errors are only honoured when the errors array lines up
                                // one-to-one with guids; otherwise no entry is filtered out for
                                // errors.
                                if (errors != null &&
                                    (errors.Length == guids.Length && !string.IsNullOrEmpty(errors[i])))
                                {
                                    // don't include the active fields with errors
                                    // or broken active fields
                                    continue;
                                }

                                // Entries with no GUID or with slide number 0 are skipped.
                                // Example: guids ["a","b"] with slideNumbers [3,0] keeps only "a".
                                if (guids[i] != null && slideNumbers[i] != 0)
                                {
                                    // A missing or unconvertible text range entry gives a null
                                    // list rather than stopping the loop.
                                    List<TextRange> textRanges =
                                        ConvertTextRangeObjectArrayToList(textRangesComObjects[i] as object[]);
                                    List<PowerPointHighlighter.Bounds> boundsList =
                                        PowerPointHighlighter.Bounds.CreateBoundsFromArray(bounds[i] as object[]);

                                    ActiveFieldSelection newActiveFieldSelection = new ActiveFieldSelection(pptApp,
                                        formats[i], formulas[i], guids[i], values[i], slideNumbers[i], boundsList,
                                        textRanges);

                                    // A field can be reported more than once, for example once per
                                    // text range; only the first entry for each GUID is kept.
                                    // Example: guids ["a","a"] on slides 3 and 5 yields one field,
                                    // the one on slide 3.
                                    if (!activeFieldSelectionGroup.Contains(newActiveFieldSelection.Guid))
                                    {
                                        activeFieldInfo.Add(newActiveFieldSelection);
                                        activeFieldSelectionGroup.Add(newActiveFieldSelection.Guid);
                                    }
                                }
                            }

                            return activeFieldInfo;
                        }
                        catch (IndexOutOfRangeException iore)
                        {
                            // Logged, and an empty list replaces any partial result so callers
                            // never get fields from misaligned arrays.
                            OfficeLogger.Error(iore);

                            return new List<ActiveFieldSelection>();
                        }
                    }
                }

                return activeFieldInfo;
            }
            catch (Exception)
            {
                // Null here is tolerated by SortTogether, which skips it.
                return null;
            }
        }

        /// <summary>
        /// Casts each COM object to TextRange. Returns null for null input, and also when any
        /// element fails the cast (after logging), so one bad element discards the whole list.
        /// </summary>
        public static List<TextRange> ConvertTextRangeObjectArrayToList(object[] textRangeObjects)
        {
            try
            {
                if (textRangeObjects == null)
                {
                    return null;
                }

                List<TextRange> list = new List<TextRange>();

                foreach (var obj in textRangeObjects)
                {
                    list.Add((TextRange)obj);
                }

                return list;
            }
            catch (Exception e)
            {
                OfficeLogger.Error(e);

                return null;
            }
        }

        #endregion

        #region Get active Graphs

        /// <summary>
        /// Slide-range selections search only those selected slides that are the top slide;
        /// shape-range selections search the selected shapes and their groups. Text-range and other
        /// selections find no charts. Exceptions here are not caught and reach the public caller.
        /// </summary>
        private static List<ActiveGraphSelection> GetActiveGraphsFromSelection(PowerPointSelectionInfoBase selectionInfo,
            PowerPointApplication pptApplication)
        {
            List<ActiveGraphSelection> activeGraphsSelection = new List<ActiveGraphSelection>();
            if (selectionInfo.Type == OfficeSelectionType.PowerPointSlideRange)
            {
                activeGraphsSelection.AddRange(
                    GetActiveGraphsFromSlideRange(selectionInfo.PowerPointSelection.SlideRange, pptApplication));
            }
            else if (selectionInfo.Type == OfficeSelectionType.PowerPointShapeRange)
            {
                activeGraphsSelection.AddRange(
                    GetActiveGraphsFromShapeRange(selectionInfo.SelectedObject as ShapeRange));
            }

            return activeGraphsSelection;
        }

        private static List<ActiveGraphSelection> GetAllActiveGraphs(PowerPointApplication pptApplication)
        {
            // Every slide is passed in, but GetActiveGraphsFromSlideRange filters to the top
            // slide, so only charts on that slide are returned.
            List<ActiveGraphSelection> activeGraphsInfo =
                GetActiveGraphsFromSlideRange(pptApplication.ActivePresentation.Slides.Range(),
                    pptApplication);
            // Orders the charts by Index before SortTogether merges and sorts them again.
            activeGraphsInfo.Sort((x, y) => x.Index.CompareTo(y.Index));

            return activeGraphsInfo;
        }

        private static List<ActiveGraphSelection> GetActiveGraphsFromSlideRange(SlideRange slideRange,
            PowerPointApplication pptApplication)
        {
            List<ActiveGraphSelection> activeGraphsInfo = new List<ActiveGraphSelection>();

            // only find graphs on the top most slides
            foreach (Slide slide in slideRange.Cast<Slide>()
                         .Where(slide => slide.SlideIndex == pptApplication.TopSlide))
            {
                activeGraphsInfo.AddRange(GetActiveGraphsFromShapeRange(slide.Shapes.Range()));
            }

            return activeGraphsInfo;
        }

        private static List<ActiveGraphSelection> GetActiveGraphsFromShapeRange(ShapeRange shapeRange)
        {
            List<ActiveGraphSelection> activeGraphsFromShape = new List<ActiveGraphSelection>();
            // A shape counts as a chart when it is an embedded OLE object whose ProgID equals one
            // of the two accepted chart-control strings; groups are recursed into so charts are
            // found at any nesting depth. ProgID is only read once the type check passes, because
            // the && stops evaluation for other shapes.
            foreach (Shape shape in shapeRange)
            {
                // If the shape returned is a chart
                if (shape.Type == MsoShapeType.msoEmbeddedOLEObject &&
                    (shape.OLEFormat.ProgID == "FDSCHART.FDSChartCtrl.1" ||
                     shape.OLEFormat.ProgID == "FDSCHART.FDSChartCtrlUnicode.1"))
                {
                    activeGraphsFromShape.Add(new ActiveGraphSelection(shape));
                }
                else // if the shape is a group of other shapes
                {
                    if (shape.Type == MsoShapeType.msoGroup)
                    {
                        activeGraphsFromShape.AddRange(GetActiveGraphsFromShapeRange(shape.GroupItems.Range()));
                    }
                }
            }

            return activeGraphsFromShape;
        }

        #endregion

        #endregion
    }

    /// <summary>
    /// Adapts one collected IActiveObjectSelection to the OfficeSelectionInfoBase contract so it
    /// can be handled like any other Office selection.
    /// </summary>
    public class PowerPointActiveObjectSelectionInfo : OfficeSelectionInfoBase
    {
        #region Fields

        private readonly IActiveObjectSelection _selectedObject;

        #endregion

        #region Constructor

        public PowerPointActiveObjectSelectionInfo(IActiveObjectSelection selection)
        {
            _selectedObject = selection;
        }

        #endregion

        #region Public Properties

        public override OfficeSelectionType Type
        {
            get
            {
                // Translates the object's own type into the Office selection type; any value not
                // listed maps to Other.
                switch (_selectedObject.Type)
                {
                    case ActiveObjectSelectionType.PptActiveField:
                        return OfficeSelectionType.ActiveField;
                    case ActiveObjectSelectionType.PptActiveGraph:
                        return OfficeSelectionType.ActiveGraph;
                    case ActiveObjectSelectionType.LinkedItem:
                        return OfficeSelectionType.LinkedItem;
                    case ActiveObjectSelectionType.None:
                        return OfficeSelectionType.NoSelection;
                    case ActiveObjectSelectionType.LinkedSlide:
                        return OfficeSelectionType.LinkedSlide;
                    default:
                        return OfficeSelectionType.Other;
                }
            }
        }

        public override OfficeSelectionApplication Application => OfficeSelectionApplication.PowerPoint;

        /// <summary>
        /// Returns the wrapped IActiveObjectSelection itself, not a PowerPoint COM object.
        /// </summary>
        public override object SelectedObject => _selectedObject;

        #endregion

        #region Public Functions

        /// <summary>
        /// Two selections match only when the base comparison passes, both or neither wrap an
        /// object, the other is also this type, and the wrapped objects report themselves as the
        /// same.
        /// </summary>
        public override bool IsSameAs(OfficeSelectionInfoBase compareObject)
        {
            if (!base.IsSameAs(compareObject))
            {
                return false;
            }

            // Exactly one side being null means the selections differ; this avoids calling
            // IsSameAs on a null object in that case.
            if ((this.SelectedObject != null && compareObject.SelectedObject == null) ||
                (this.SelectedObject == null && compareObject.SelectedObject != null))
            {
                return false;
            }

            // A comparison object of any other OfficeSelectionInfoBase subclass is treated as
            // different.
            PowerPointActiveObjectSelectionInfo compareSelection =
                compareObject as PowerPointActiveObjectSelectionInfo;
            if (compareSelection == null)
            {
                return false;
            }

            return _selectedObject.IsSameAs(compareSelection._selectedObject);
        }

        #endregion
    }
}
