using System;
using System.Collections.Generic;
using System.Diagnostics;
using BelreVo.Interop.CoiDirector;
using BelreVo.Interop.CoiEvent;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Utilities.Office.Word
{
    using Word = Microsoft.Office.Interop.Word;
    using Office = Microsoft.Office.Core;
    /// <summary>
    /// Factory class to help gather and compile the active Objects in a Word Document + Current Selection
    ///  - Linked Items
    ///  - Active Fields
    ///  - FDSCharts (Active Graphs)
    /// </summary>
    public class WordActiveObjectSelectionFactory
    {
        public static ILinkedItemProvider DMPresLinkAssembly;

        /// <summary>
        /// Each individual type of selection in these methods wrapped in a try/catch block so that
        /// an excpetion from one does not cause another type of selection to fail to be found/retrieved
        /// </summary>
        public static List<IActiveObjectSelection> GetActiveObjectsFromSelection(ICoiDirectorInternal coiDirector, WordApplication wordApp, WordSelectionInfoBase selection)
        {
            try
            {
                // Each gatherer handles its own failures, so one failing source does not remove
                // the other object kinds.
                return SortTogether(GetActiveFields(coiDirector), ValidateActiveGraphsInSelection(selection), GetLinkedItemsFromSelection(selection));
            }
            catch (Exception ex)
            {
                Log.Error(ex);
                return new List<IActiveObjectSelection>();
            }
        }

        private static List<IActiveObjectSelection> SortTogether(
            List<ActiveFieldSelection> activeFieldSelection,
            List<ActiveGraphSelection> activeGraphSelection,
            List<WordLinkedItemSelection> linkedItemSelection)
        {
            var objectsSelected = new List<IActiveObjectSelection>();
            if (activeFieldSelection != null)
                objectsSelected.AddRange(activeFieldSelection);
            if (activeGraphSelection != null)
                objectsSelected.AddRange(activeGraphSelection);
            if (linkedItemSelection != null)
                objectsSelected.AddRange(linkedItemSelection);
            
            // Orders objects by page position top to bottom, then left to right, with type as the
            // tie-break; for example (10,5) comes before (10,20), which comes before (12,0).
            objectsSelected.Sort((a, b) =>
                                     {
                                         var result = a.Top.CompareTo(b.Top);
                                         if (result != 0) return result;
                                         result = a.Left.CompareTo(b.Left);
                                         if (result != 0) return result;
                                         return a.Type.CompareTo(b.Type);
                                     });
            return objectsSelected;
        }

        /// <summary>
        /// Helper to determine if an Active Event has valid results
        /// </summary>
        [DebuggerStepThrough]
        static bool HaveValidResults(ICoiEvent coiEvent)
        {
            try
            {
                // A missing or non-boolean RESULT counts as no results.
                return (bool)coiEvent.GetProperty("RESULT");
            }
            catch (Exception)
            {
                return false;
            }
        }


        public static List<ActiveFieldSelection> GetActiveFields(ICoiDirectorInternal coiDirector)
        {
            try
            {
                var allGuidsSelected = new HashSet<string>();

                var coiEvent = CoCreateInstanceInProc.Create<ICoiEvent2>(typeof(CoiEventImplClass).GUID);
                var activeFields = new List<ActiveFieldSelection>();
                if (coiEvent == null)
                {
                    OfficeLogger.Error("Unable to create CoiEvent");
                    return activeFields;
                }

                coiEvent.ActionID = "AF.WordGetAFInfo";
                // Asks only for fields in the current selection, not the whole document.
                coiEvent.SetProperty("ALLDFS", false);
                coiDirector.PostCoiEvent(coiEvent);

                if(!HaveValidResults(coiEvent))
                    return activeFields;

                var formats = coiEvent.GetProperty("FORMATS") as string[];
                var formulas = coiEvent.GetProperty("FORMULAS") as string[];
                var guids = coiEvent.GetProperty("GUIDS") as string[];
                var values = coiEvent.GetProperty("VALUES") as string[];
                var lefts = coiEvent.GetProperty("RANGELEFTS") as float[];
                var tops = coiEvent.GetProperty("RANGETOPS") as float[];

                try
                {
                    // The arrays are parallel and indexed by the GUID list; a shorter array ends
                    // in an empty list, and a null one falls to the outer catch, which returns
                    // null.
                    for (var i = 0; i < guids.Length; i++)
                    {
                        var af = new ActiveFieldSelection(formats[i], formulas[i], guids[i], values[i], tops[i], lefts[i]);

                        // A duplicate GUID keeps its first occurrence only.
                        if (allGuidsSelected.Contains(af.Guid))
                            continue;

                        activeFields.Add(af);

                        allGuidsSelected.Add(af.Guid);
                    }

                    return activeFields;

                }
                catch (IndexOutOfRangeException ex)
                {
                    OfficeLogger.Error(ex);
                    return new List<ActiveFieldSelection>();
                }
            }
            catch (Exception ex)
            {
                Log.Error(ex);
                return null;
            }
        }

        /// <summary>
        /// Loops through FDS charts and validates if they are selected in the current selection
        /// If they are, they are added to a list to be highlighted.
        /// </summary>
        static List<ActiveGraphSelection> ValidateActiveGraphsInSelection(WordSelectionInfoBase selection)
        {
            try
            {
                var activeGraphs = new List<ActiveGraphSelection>();
                // Only range selections can contain charts; the no-selection state yields none.
                if (selection.Type != OfficeSelectionType.WordRange)
                    return activeGraphs;

                var rangeSelection = selection as WordSelectionInfoRange;

                activeGraphs.AddRange(GetInlineActiveGraphs(rangeSelection.InlineShapes));

                activeGraphs.AddRange(GetShapeActiveGraphs(rangeSelection.ShapeRange));

                return activeGraphs;
            }
            catch (Exception ex)
            {
                if (ex.Message != "Object has been deleted.")//Ignore the error. This happens if the user deletes a chart while it is selected
                    //Need to catch somewhere below this level of the thread
                    Log.Error(ex);

                return new List<ActiveGraphSelection>();
            }
        }


        /// <summary>
        /// Return a list of all the inline Fds Charts in the passed InlineShapes collection
        /// </summary>
        static List<ActiveGraphSelection> GetInlineActiveGraphs(Word.InlineShapes inlineShapes)
        {
            var activeGraphs = new List<ActiveGraphSelection>();
            foreach (Word.InlineShape shape in inlineShapes)
            {

                if (shape.Type == Word.WdInlineShapeType.wdInlineShapeEmbeddedOLEObject)
                {
                    // Matches both chart control ProgIDs, ANSI and Unicode.
                    if (shape.OLEFormat.ProgID == "FDSCHART.FDSChartCtrl.1" ||
                     shape.OLEFormat.ProgID == "FDSCHART.FDSChartCtrlUnicode.1")
                    {
                        activeGraphs.Add(new ActiveGraphSelection(shape));
                    }
                }
            }

            return activeGraphs;

                
        }

        /// <summary>
        /// Return a list of all the floaating (shape) Fds Charts in the passed ShapeRange
        /// </summary>
        static List<ActiveGraphSelection> GetShapeActiveGraphs(Word.ShapeRange shapeRange)
        {
            var activeGraphs = new List<ActiveGraphSelection>();

            foreach (Word.Shape shape in shapeRange)
            {
                if (shape.Type == Office.MsoShapeType.msoEmbeddedOLEObject)
                {
                    if (shape.OLEFormat.ProgID == "FDSCHART.FDSChartCtrl.1" ||
                    shape.OLEFormat.ProgID == "FDSCHART.FDSChartCtrlUnicode.1")
                    {
                        activeGraphs.Add(new ActiveGraphSelection(shape));
                        // A matched chart skips the group check below.
                        continue;
                    }
                }

                if (shape.Type == Office.MsoShapeType.msoGroup)
                {
                    var groupItems = shape.GroupItems;
                    //Because GetShapeActiveGraphs takes in a ShapeRange, I have to explictly make these fields for this to work.
                    Word.ShapeRange range;
                    object index = null;
                    // Passing a null index gets every group member as a ShapeRange, so charts
                    // nested inside groups are found recursively.
                    range = groupItems.Range(ref index);
                    activeGraphs.AddRange(GetShapeActiveGraphs(range));
                    
                }
            }
            return activeGraphs;
        }



        static List<WordLinkedItemSelection> GetLinkedItemsFromSelection(WordSelectionInfoBase selectionInfo)
        {
            var items = new List<WordLinkedItemSelection>();
            
            try
            {
                // A null provider makes the call throw, and the catch turns that into an empty
                // list.
                items.AddRange(WordLinkedItemSelection.GetLinkedItemSelections(selectionInfo.WordSelection,  DMPresLinkAssembly ));
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
            return items;
        }

    }
}
