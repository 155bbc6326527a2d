using System;
using System.Linq;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.Utilities.Office.PowerPoint
{
    /// <summary>
    /// Static factory class for generating PowerPointSelectionInfo based on the current
    /// PowerPoint selection.
    /// </summary>
    internal class PowerPointSelectionInfoFactory
    {
        /// <summary>
        /// Creates a new implementation of PowerPointSelection based on the current PowerPoint Selection
        /// </summary>
        public static PowerPointSelectionInfoBase NewPowerPointSelectionInfo(PowerPointApplication pptApplication)
        {
            try
            {
                var currentSelection = pptApplication.TryGetActiveSelection;
                //Check for a NULL object (no selection)
                if (currentSelection is null)
                {
                    return new PowerPointNoSelection(pptApplication, currentSelection);
                }

                // If the user has changed this application from slide or outline view to some other view (e.g. the notes or a master view),
                // then recognize that the user is no longer in a state where we support the change, and return null; this will cause all listeners to
                // return to their unselected states.
                if (!pptApplication.IsInStandardView && !pptApplication.IsInSlideSorterView())
                {
                    return new PowerPointOtherViewSelection(pptApplication, currentSelection);
                }

                // current PowerPoint selection type
                switch (currentSelection.Type)
                {
                    //------------------- SLIDE SELECTION ----------------------------------
                    case PpSelectionType.ppSelectionSlides:
                        return new PowerPointSlideRangeSelection(pptApplication, currentSelection);

                    //------------------- SHAPE SELECTION -----------------------------------
                    case PpSelectionType.ppSelectionShapes:
                        return new PowerPointShapeRangeSelection(pptApplication, currentSelection);

                    //------------------- TEXT SELECTION ------------------------------------
                    case PpSelectionType.ppSelectionText:

                        // If you are an outline view, PPT returns this as the selection type due to a bug.
                        // See http://support.microsoft.com/kb/555489
                        // In this case, we are checking for **text** selections (cursor in slide title)
                        // In the case of outline differences when selecting things like images and tables, see below
                        if (pptApplication.IsOutlineViewActive())
                        {
                            return new PowerPointSlideRangeSelection(pptApplication, currentSelection);
                        }
                        else
                        {
                            return new PowerPointTextRangeSelection(pptApplication, currentSelection);
                        }

                    //------------------- EMPTY SELECTION ------------------------------------
                    case PpSelectionType.ppSelectionNone:

                        //we do not always get a text selection when we have an empty slide in outline view, so make sure that
                        //an empty slide selection in outline view is treated as a null selection and not as a no selection
                        if (pptApplication.IsInNonEmptySlideView())
                        {
                            return new PowerPointSlideRangeSelection(pptApplication, currentSelection);
                        }

                        return new PowerPointNoSelection(pptApplication, currentSelection);

                    default:
                        return new PowerPointNoSelection(pptApplication, currentSelection);
                }
            }
            catch (Exception e)
            {
                OfficeLogger.Error(e);
                // Reads the selection again after a failure; if that read throws too, the
                // exception escapes to the caller.
                return new PowerPointNoSelection(pptApplication, pptApplication.TryGetActiveSelection);
            }
        }

        /// <summary>
        /// returns a string that contains the identifying information for the passed shape.
        /// This string along with the current text in the shape provides an identifier
        /// that is unique until the user modifies the text.
        /// </summary>
        /// <param name="shape"></param>
        internal static string GetIDFromShape(PowerPointApplication pptApplication, Shape shape)
        {
            // Highlight boxes carry this suffix, so drawing them never changes the identifier or
            // triggers a selection change.
            if (shape.Name.EndsWith(" Highlight"))
            {
                return "";
            }

            if (shape.Type == MsoShapeType.msoTable)
            {
                return GetIDFromTable(pptApplication, shape);
            }

            var buff = new System.Text.StringBuilder("[");

            // If the shape is a group then recursively itterate through the shape group
            if (shape.Type == MsoShapeType.msoGroup)
            {
                buff.Append(" GroupShape[");
                // Range(null) returns every item in the group, and each member is handled by this
                // method again, so nested groups are followed as well.
                foreach (Shape currentShape in shape.GroupItems.Range(null))
                {
                    buff.Append(GetIDFromShape(pptApplication, currentShape));
                }
                buff.Append("]");
                return buff.ToString();
            }

            var shapeId = PowerPointApplication.TryGetShapeId(shape);
            buff.Append(shapeId);
            // Ueless stupid crap that I am leaving here because I did not write it
            // and it should not affect anything at all but if it doesn't get worse
            // on autotests it may be important and I just can't see it.
            buff.AppendFormat(" Top - {0}, Left - {1}", shape.Top, shape.Left);

            // text associated with shape
            var text = PowerPointApplication.TryGetTextFromShape(shape);
            if (!string.IsNullOrEmpty(text))
            {
                buff.Append("-");
                buff.Append(text);
            }

            buff.Append("]");

            return buff.ToString();
        }

        /// <summary>
        /// returns a string that contains the identifying information for the passed slide.
        /// We want to create a string representaiton for a slide that includes the slide ID
        /// and the shape id / text for any shape on the slide. For a PowerPoint slide, the
        /// slideId stays the same even when shapes or text changes, hence this additional data.
        /// </summary>
        internal static string GetIDFromSlide(PowerPointApplication pptApplication, Slide slide)
        {
            var idString = new System.Text.StringBuilder(slide.SlideID.ToString());

            //add indenting format for each element inside this
            idString.Append("{");
            // Shape order follows the slide's z-order, so reordering shapes changes the
            // identifier.
            foreach (Shape shape in slide.Shapes.Range())
            {
                idString.Append(GetIDFromShape(pptApplication, shape));
            }
            idString.Append("}");

            return idString.ToString();
        }


        /// <summary>
        /// returns a string that contains the identifying information for the passed table.
        ///
        /// this implementation gets the ID / text associated with the entire table, without considering any selected cells.
        /// </summary>
        internal static string GetIDFromTable(PowerPointApplication pptApplication, Shape shape)
        {
            try
            {
                var table = shape.Table;
                //default to the entire table
                int selectedRowStart = -1;
                int selectedColStart = -1;
                int selectedRowEnd = -1;
                int selectedColEnd = -1;

                //find out where we are selected.
                //we need this special  case, because in slide sorter mode, all cells are treated
                //as if they are wihout a selection state, even inside of a selected slide.
                if (!pptApplication.IsInSlideSorterView())
                {
                    // Columns are scanned left to right and rows top to bottom within each column,
                    // so the start is the first selected cell by column, then by row.
                    for (var c = 1; c <= table.Columns.Count && selectedColStart == -1; c++)
                    {
                        for (var r = 1; r <= table.Rows.Count; r++)
                        {
                            if (table.Cell(r, c).Selected)
                            {
                                selectedRowStart = r;
                                selectedColStart = c;
                                break;
                            }
                        }
                    }
                }

                //if we are in slide sorter mode then build a string representaiton of the entire table
                //else build a string representaiton of the selected cell(s)
                if (selectedRowStart == -1)
                {
                    selectedRowStart = 1;
                    selectedColStart = 1;
                    selectedRowEnd = table.Rows.Count;
                    selectedColEnd = table.Columns.Count;
                }
                else
                {
                    // Scans backward in the same column-major order to find the last selected
                    // cell; a non-rectangular selection is widened to its bounding box.
                    for (int c = table.Columns.Count; c > 0 && selectedColEnd == -1; c--)
                    {
                        for (int r = table.Rows.Count; r > 0; r--)
                        {
                            if (table.Cell(r, c).Selected)
                            {
                                selectedRowEnd = r;
                                selectedColEnd = c;
                                break;
                            }
                        }
                    }
                }

                //this StringBuilder is made to include the row/cell location [for when row/cell selection is implemented]
                //and the text in the table -- always organized left to right, top to bottom, although this is likely overkill.
                var buff = new System.Text.StringBuilder(123);
                buff.Append(PowerPointApplication.TryGetShapeId(shape) + " ");
                for (int r = selectedRowStart; r <= selectedRowEnd; r++)
                {
                    for (int c = selectedColStart; c <= selectedColEnd; c++)
                    {
                        buff.AppendFormat("({0},{1})", r, c);
                        buff.Append(PowerPointApplication.TryGetTextFromShape(table.Cell(r, c).Shape));
                    }
                }
                // This closing brace has no opening brace before it in the string.
                buff.Append('}');

                return buff.ToString();
            }
            catch(Exception e)
            {
                OfficeLogger.Error(e);
                return DefaultTableSelectionId;
            }
        }

        /// <summary>
        /// Default ID for table selection. Just need to fallback on something
        /// if IDFromTable blows up.
        /// </summary>
        private const string DefaultTableSelectionId = "Default Table ID";
    }
}
