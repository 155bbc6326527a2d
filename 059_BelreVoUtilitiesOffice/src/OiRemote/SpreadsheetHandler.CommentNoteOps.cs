/*
 * Reads and edits cell notes and threaded comments through Excel COM interop, returning result
 * objects instead of throwing. The two workbook-wide readers resolve the workbook, take either the
 * caller's worksheet list or every sheet, and skip sheets whose name contains the "__FDSCACHE__"
 * marker. They walk each sheet's 1-based COM collection: a failing item is logged and skipped,
 * while a failing sheet ends the whole call with a failed result. The single-range methods
 * validate arguments, run ThrowIfBusyOrInEditMode before touching any range, and turn every
 * exception into a failed result carrying its message.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using BelreVo.Utilities.Office.Excel;
using BelreVo.Utilities.Office.Excel.Exceptions;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Excel.Models.Results;
using BelreVo.Utilities.Office.OiRemote.Excel.Models.WorkbookObjects;
using ExcelInterop = Microsoft.Office.Interop.Excel;

namespace BelreVo.Utilities.Office.OiRemote
{
    [ExcludeFromCodeCoverage]
    public partial class SpreadsheetHandler : Interfaces.ISpreadsheetHandler
    {
#region Error Codes
        /// <summary>
        /// A dictionary with the information about ALVATEC Excel error codes.
        /// </summary>
        private static readonly Dictionary<int, string> ExcelErrorCodes = new Dictionary<int, string>()
        {
            // <code, excelError>
            {-2146826288, "#NULL!"},
            {-2146826281, "#DIV/0!"},
            {-2146826273, "#VALUE!"},
            {-2146826265, "#REF!"},
            {-2146826259, "#NAME?"},
            {-2146826252, "#NUM!"},
            {-2146826246, "#N/A"},
            {-2146826243, "#SPILL!"},
            {-2146826242, "#CONNECT!"},
            {-2146826241, "#BLOCKED!"},
            {-2146826239, "#FIELD!"},
            {-2146826238, "#CALC!"},
        };
#endregion

        // Default prefixes which connot be set as Named Ranges
        private static readonly string[] DefaultReservedNamePrefixes = new string[] { @"APWREFV" };

        /// <summary>
        /// Static, so one handler instance is shared by every SpreadsheetHandler in the process.
        /// </summary>
        private static readonly UndoConnector.UndoHandler _undoHandler = new UndoConnector.UndoHandler();

        /// <summary>
        /// Pairs a COM Name object with its bare name, an integer scope and a referenced flag, so
        /// these values can be carried together as one item.
        /// </summary>
        private sealed class NamedRangeCandidate
        {
            public ExcelInterop.Name ComName { get; set; }

            public string BareName { get; set; }

            public int Scope { get; set; }

            public bool Referenced { get; set; }
        }

        public GetCommentResult GetAllComments(GetAllCommentOptions options)
        {
            var comments = new List<Comment>();
            // This call sits outside any try, so an exception while resolving the workbook reaches
            // the caller instead of becoming a failed result.
            ExcelInterop.Workbook workbook = GetTargetWorkbook(options?.WorkbookName);
            // The null-conditional chain yields false when options or its list is null, and the
            // count check catches an empty list, so all three cases fall back to every sheet in
            // the workbook.
            List<string> worksheetNames = options?.WorksheetNames?.Count > 0
                ? options.WorksheetNames
                : workbook.Sheets.Cast<ExcelInterop.Worksheet>().Select(s => s.Name).ToList();

            foreach (string sheetName in worksheetNames)
            {
                if (sheetName.Contains("__FDSCACHE__"))
                {
                    continue;
                }

                try
                {
                    ExcelInterop.Worksheet worksheet = GetTargetWorksheet(workbook, sheetName);
                    // Late-bound through dynamic, so the property is looked up at runtime; if the
                    // binder or COM cannot resolve it, the sheet-level catch returns a failed
                    // result.
                    dynamic threadedComments = ((dynamic)worksheet).CommentsThreaded;
                    // Count is read again on each pass, and the loop runs from 1 to Count
                    // inclusive because COM collections are 1-based.
                    for (int index = 1; index <= threadedComments.Count; index++)
                    {
                        try
                        {
                            dynamic threadedComment = threadedComments.Item(index);
                            // Parent is read and discarded first, so an exception from it goes to
                            // the per-item catch and the loop moves on to the next index.
                            _ = threadedComment.Parent;
                            // The Comment is built from the threaded comment's parent together
                            // with its 1-based position in the sheet's collection.
                            comments.Add(new Comment(threadedComment.Parent, index));
                            OfficeLogger.Info(string.Format("Retrieved comment at index {0} of sheet {1}.", index, sheetName));
                        }
                        catch (Exception ex)
                        {
                            OfficeLogger.Error(string.Format("Error retrieving comment at index {0} from sheet {1}:", index, sheetName), ex);
                        }
                    }
                }
                catch (Exception ex)
                {
                    OfficeLogger.Error("Error retrieving all comments from worksheet " + sheetName + ":", ex);
                    // Comments gathered from earlier sheets are dropped; the caller gets only the
                    // failure message.
                    return new GetCommentResult(false, ex.Message);
                }
            }

            return new GetCommentResult(comments);
        }

        public GetNoteResult GetNote(RangeReferenceAddress addr)
        {
            try
            {
                if (addr == null)
                {
                    throw new ArgumentNullException(nameof(addr));
                }

                // The busy/edit-mode check runs before the range lookup, so a throw here changes
                // nothing and becomes a failed result.
                ThrowIfBusyOrInEditMode(new ExcelApplication(_excelInteropApp));
                ExcelInterop.Range range = GetRangeFromReferenceAddress(addr);
                var notes = new List<Note>();
                // For a multi-cell range, one Note is added for each cell that has one. A range
                // with no notes still succeeds, with an empty list.
                foreach (ExcelInterop.Range cell in range.Cells)
                {
                    if (cell.Comment != null)
                    {
                        // Unlike GetAllNotes, no collection index is passed here, because cells
                        // are visited through the range rather than through the sheet's Comments
                        // collection.
                        notes.Add(new Note(cell.Comment, null));
                        OfficeLogger.Debug("Retrieved note on cell " + cell.Address[Type.Missing, Type.Missing, ExcelInterop.XlReferenceStyle.xlA1, Type.Missing, Type.Missing] + " of sheet " + addr.WorksheetName + ".");
                    }
                }

                return new GetNoteResult(notes);
            }
            catch (Exception ex)
            {
                OfficeLogger.Error("Error getting note:", ex);
                return new GetNoteResult(false, ex.Message);
            }
        }

        public SetNoteResult SetNote(RangeReferenceAddress addr, SetNoteOptions options)
        {
            try
            {
                if (addr == null)
                {
                    throw new ArgumentNullException(nameof(addr));
                }

                if (options == null)
                {
                    throw new ArgumentNullException(nameof(options));
                }

                // Rejects null, "" and whitespace-only text such as "   ", so an empty note is
                // never created.
                if (string.IsNullOrWhiteSpace(options.Text))
                {
                    throw new ArgumentException("Text cannot be null or empty.", nameof(options));
                }

                ThrowIfBusyOrInEditMode(new ExcelApplication(_excelInteropApp));
                ExcelInterop.Range cell = GetRangeFromReferenceAddress(addr);
                // Count is the number of cells in the range, so "B2" passes, while "A1:B2" has 4
                // cells and is rejected.
                if (cell.Count != 1)
                {
                    throw new ExcelRangeInvalidException("Cell reference '" + addr.Address + "' must refer to a single cell.");
                }

                if (cell.Comment != null)
                {
                    // With ReplaceExisting false, the exception is caught below and returned as a
                    // failed result, so the existing note is left unchanged.
                    if (!options.ReplaceExisting)
                    {
                        throw new InvalidOperationException("A note already exists on cell " + cell.Address[Type.Missing, Type.Missing, ExcelInterop.XlReferenceStyle.xlA1, Type.Missing, Type.Missing] + ". Set replaceExisting to true to overwrite it.");
                    }

                    // The old note is deleted first because Excel's AddComment fails on a cell
                    // that already has a comment.
                    cell.Comment.Delete();
                }

                cell.AddComment(options.Text);
                return new SetNoteResult(true, null);
            }
            catch (Exception ex)
            {
                OfficeLogger.Error("Error setting note:", ex);
                return new SetNoteResult(false, ex.Message);
            }
        }

        public DeleteNoteResult DeleteNote(RangeReferenceAddress addr)
        {
            try
            {
                if (addr == null)
                {
                    throw new ArgumentNullException(nameof(addr));
                }

                ThrowIfBusyOrInEditMode(new ExcelApplication(_excelInteropApp));
                foreach (ExcelInterop.Range cell in GetRangeFromReferenceAddress(addr).Cells)
                {
                    // Cells without a note are skipped by the null-conditional, so the call
                    // succeeds even if nothing was deleted. If it fails partway, notes already
                    // deleted stay deleted.
                    cell.Comment?.Delete();
                }

                return new DeleteNoteResult(true, null);
            }
            catch (Exception ex)
            {
                OfficeLogger.Error("Error deleting note:", ex);
                return new DeleteNoteResult(false, ex.Message);
            }
        }

        public GetNoteResult GetAllNotes(GetAllNoteOptions options)
        {
            var notes = new List<Note>();
            ExcelInterop.Workbook workbook = GetTargetWorkbook(options?.WorkbookName);
            List<string> worksheetNames = options?.WorksheetNames?.Count > 0
                ? options.WorksheetNames
                : workbook.Sheets.Cast<ExcelInterop.Worksheet>().Select(s => s.Name).ToList();

            foreach (string sheetName in worksheetNames)
            {
                if (sheetName.Contains("__FDSCACHE__"))
                {
                    continue;
                }

                try
                {
                    // The sheet's Comments collection holds the classic cell notes, not threaded
                    // comments.
                    ExcelInterop.Comments sheetComments = GetTargetWorksheet(workbook, sheetName).Comments;
                    for (int index = 1; index <= sheetComments.Count; index++)
                    {
                        try
                        {
                            ExcelInterop.Comment comment = sheetComments.Item(index);
                            // The 1-based position is kept with each note, which GetNote does not
                            // supply.
                            notes.Add(new Note(comment, index));
                            OfficeLogger.Info(string.Format("Retrieved note at index {0} of sheet {1}.", index, sheetName));
                        }
                        catch (Exception ex)
                        {
                            OfficeLogger.Error(string.Format("Error retrieving note at index {0} from sheet {1}:", index, sheetName), ex);
                        }
                    }
                }
                catch (Exception ex)
                {
                    OfficeLogger.Error("Error retrieving all notes from worksheet " + sheetName + ":", ex);
                    // As with comments, notes already collected are discarded when one sheet
                    // fails.
                    return new GetNoteResult(false, ex.Message);
                }
            }

            return new GetNoteResult(notes);
        }
    }
}
