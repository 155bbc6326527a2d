/*
 * Declares the operations a caller can run against a spreadsheet application: workbooks,
 * worksheets, ranges, named objects, shapes, notes and comments, filters, validation, undo scopes
 * and saving. Cells and areas are addressed through RangeReferenceAddress. Most calls take an
 * options object that may be left null. Most operations return a dedicated result type, while
 * AddWorkbook, AddWorksheet, InsertContentsToRange, SelectRange, ApplicationCalculate and
 * RemoveMatchingHyperlinks return nothing. GetWorkbookNamedObjects is the only asynchronous
 * member, and every other call returns synchronously.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Excel.Models.Results;

namespace BelreVo.Utilities.Office.OiRemote.Interfaces
{
    public interface ISpreadsheetHandler
    {
        void AddWorkbook();

        /// <summary>
        /// Selects the workbook by its name string and returns a result object rather than void.
        /// </summary>
        ActivateWorkbookResult ActivateWorkbook(string workbookName);

        void AddWorksheet(AddWorksheetOptions options = null);

        /// <summary>
        /// Unlike most members, the options parameter has no default, so every call must supply an
        /// InsertToRangeOptions argument alongside the cells.
        /// </summary>
        void InsertContentsToRange(IEnumerable<FormulaCell> data, InsertToRangeOptions options);

        /// <summary>
        /// Returns a list of RangeInfo for one address, and RangeInfoOptions may be omitted.
        /// </summary>
        List<RangeInfo> GetRangeInfo(RangeReferenceAddress address, RangeInfoOptions options = null);

        string GetActiveCellAddress();

        /// <summary>
        /// Takes an explicit workbook name, whereas GetActiveWorkbookSheetsInfo below always works
        /// on the active workbook.
        /// </summary>
        List<Sheet> GetWorkbookSheets(string workbookName, SheetOptions options = null);

        /// <summary>
        /// Returns the index, name and type of each sheet of the active workbook, with the properties the options name
        /// (<see cref="SheetInfoProperties"/>).
        /// </summary>
        List<SheetInfo> GetActiveWorkbookSheetsInfo(SheetInfoOptions options = null);

        /// <summary>
        /// The address returned has the type that SelectRange and the other range members take, so
        /// it can be passed straight back to them.
        /// </summary>
        RangeReferenceAddress GetSelectedAddressRange();

        void SelectRange(RangeReferenceAddress address);

        /// <summary>
        /// Returns the mode as a string, while SetCalculationMode takes the CalculationMode enum,
        /// so a value read here is not directly the setter's argument type.
        /// </summary>
        string GetCalculationMode();

        SetCalculationModeResult SetCalculationMode(CalculationMode calculationMode);

        /// <summary>
        /// The calculation type is an optional string that defaults to null.
        /// </summary>
        void ApplicationCalculate(string calculationType = null);

        ExcelWorkbookModel[] GetOpenWorkbooks();

        /// <summary>
        /// workbookName defaults to default, which for a string is null.
        /// </summary>
        ExcelWorkbookConnection[] GetWorkbookConnections(string workbookName = default);

        /// <summary>
        /// ParsingLevel defaults to StringOnly when no level is given.
        /// </summary>
        List<ParsedFormula> ParseFormulas(
            RangeReferenceAddress address,
            ParsingLevel parsingLevel = ParsingLevel.StringOnly);

        /// <summary>
        /// This is the only member returning a Task, so callers must await it. workbookName
        /// defaults to null and skipHidden defaults to false.
        /// </summary>
        Task<ExcelNamedObject[]> GetWorkbookNamedObjects(
            string workbookName = default,
            bool skipHidden = false,
            NamedObjectOptions options = null);

        AddNamedObjectResult AddNamedObject(
            string name,
            NamedObjectType nameType,
            string refersTo,
            AddNamedObjectOptions options = null);

        RemoveNamedObjectResult RemoveNamedObject(
            string name,
            RemoveNamedObjectOptions options = null);

        RemoveUnusedNamedRangesResult RemoveUnusedNamedRanges(RemoveUnusedNamedRangesOptions options = null);

        IList<bool> ResizeExcelElements(IList<ResizeElementInput> data);

        /// <summary>
        /// Returns a list of FormattingApplicationError for the whole array of applications rather
        /// than a value per call.
        /// </summary>
        List<FormattingApplicationError> ApplyFormatting(RangeFormatApplication[] formatApplications);

        /// <summary>
        /// shift and copyOrigin are nullable and default to null, so either may be left
        /// unspecified.
        /// </summary>
        InsertRangeResult InsertRange(
            RangeReferenceAddress address,
            InsertRangeShiftOption? shift = null,
            InsertRangeCopyOriginOption? copyOrigin = null);

        /// <summary>
        /// shift is nullable and defaults to null when not given.
        /// </summary>
        DeleteRangeResult DeleteRange(
            RangeReferenceAddress address,
            DeleteRangeShiftOption? shift = null);
        
        GetRangeSnapshotResult GetRangeSnapshot(
            RangeReferenceAddress address);

        /// <summary>
        /// sheetName defaults to null, and location defaults to WorksheetLocation.After.
        /// </summary>
        CopyWorksheetResult CopyWorksheet(
            string sheetName = null,
            WorksheetLocation location = WorksheetLocation.After);

        ActiveExcelContext GetActiveExcelContext();

        List<IWorkbookObject> GetTables(GetTablesOptions options);

        string GetRangeAsCsv(RangeReferenceAddress address, GetRangeAsCsvOptions options = null);

        MoveRangeResult MoveRange(
            RangeReferenceAddress source,
            RangeReferenceAddress destination,
            MoveRangeOptions options = null);

        /// <summary>
        /// These eight calls each take only an address and return their own result type, with
        /// hide/show and group/ungroup as row and column pairs.
        /// </summary>
        HideRowsResult HideRows(RangeReferenceAddress address);

        HideColumnsResult HideColumns(RangeReferenceAddress address);

        ShowRowsResult ShowRows(RangeReferenceAddress address);

        ShowColumnsResult ShowColumns(RangeReferenceAddress address);

        GroupRowsResult GroupRows(RangeReferenceAddress address);

        GroupColumnsResult GroupColumns(RangeReferenceAddress address);

        UngroupRowsResult UngroupRows(RangeReferenceAddress address);

        UngroupColumnsResult UngroupColumns(RangeReferenceAddress address);

        ActivateWorksheetResult ActivateWorksheet(string worksheetName, ActivateWorksheetOptions options = null);

        RenameWorksheetResult RenameWorksheet(
            string currentWorksheetName,
            string newWorksheetName,
            RenameWorksheetOptions options = null);

        DeleteWorksheetResult DeleteWorksheet(string worksheetName, DeleteWorksheetOptions options = null);

        /// <summary>
        /// The sheet to move is not a parameter; only its target index is, with any further choice
        /// carried in MoveSheetOptions.
        /// </summary>
        MoveSheetResult MoveSheet(int newIndex, MoveSheetOptions options = null);

        /// <summary>
        /// BeginUndo takes the range to capture and a display name. EndUndo takes no arguments, so
        /// the implementation must hold whatever BeginUndo opened between the two calls.
        /// </summary>
        BeginUndoResult BeginUndo(RangeReferenceAddress captureRange, string displayName, BeginUndoOptions options = null);

        EndUndoResult EndUndo();

        /// <summary>
        /// Like ApplyFormatting, reports the outcome as a list of errors for the whole batch.
        /// </summary>
        List<ModifyShapeError> ModifyShapes(ModifyShape[] modifications);

        DeleteShapeResult DeleteShape(ShapeRef shapeRef);

        SelectShapesResult SelectShapes(SelectShapesInput input);

        /// <summary>
        /// ClearRangeOptions has no default here, so every call must pass it.
        /// </summary>
        SimpleSuccessResponse ClearRange(
            RangeReferenceAddress address,
            ClearRangeOptions options);

        /// <summary>
        /// worksheetName defaults to null, leaving only the visibility required.
        /// </summary>
        SetWorksheetVisibilityResult SetWorksheetVisibility(
            WorksheetVisibility visibility,
            string worksheetName = null,
            SetWorksheetVisibilityOptions options = null);

        ProtectSheetResult ProtectSheet(ProtectSheetOptions options = null);

        UnprotectSheetResult UnprotectSheet(UnprotectSheetOptions options = null);

        SortRangeResult SortRange(
            RangeReferenceAddress range,
            SortRangeKey[] sortKeys,
            SortRangeOptions options = null);

        FreezeUnfreezePanesResult SetFreezePanes(
            FreezePaneMode freezePaneMode,
            FreezeUnfreezePanesOptions options = null);

        /// <summary>
        /// SearchOptions defaults to default rather than to an explicit null.
        /// </summary>
        SearchResult Search(string searchTerm, SearchOptions options = default);

        GetCellErrorsResult GetCellErrors(GetCellErrorsOptions options = null);

        HyperlinkInfo[] GetAllHyperlinksInWorkbook(string workbookName = null);

        void RemoveMatchingHyperlinks(RemoveMatchingHyperlinksOptions options = null);

        HardcodeFormulasResult HardcodeFormulas(HardcodeFormulasOptions options = null);

        ExternalLink[] GetExternalLinks(GetExternalLinkOptions options = null);

        GetCircularReferencesResult GetCircularReferences(GetCircularReferencesOptions options = null);

        BreakExternalLinkResult BreakExternalLink(
            ExternalLink link,
            BreakExternalLinkOptions options = null);

        GetNoteResult GetNote(RangeReferenceAddress address);

        SetNoteResult SetNote(
            RangeReferenceAddress address,
            SetNoteOptions options = null);

        DeleteNoteResult DeleteNote(RangeReferenceAddress address);

        /// <summary>
        /// GetAllNotes returns the same GetNoteResult as GetNote, and GetAllComments the same
        /// GetCommentResult as GetComment, so each result type serves both the single-address and
        /// the all-items calls.
        /// </summary>
        GetNoteResult GetAllNotes(GetAllNoteOptions options);

        GetCommentResult GetComment(RangeReferenceAddress address);

        SetCommentResult SetComment(
            RangeReferenceAddress address,
            SetCommentOptions options = null);

        DeleteCommentResult DeleteComment(RangeReferenceAddress address);

        GetCommentResult GetAllComments(GetAllCommentOptions options);

        OpenWorkbookResult OpenWorkbook(string filePath, OpenWorkbookOptions options = null);

        ClearDocumentPropertiesResult ClearDocumentProperties(
            string[] propertyTypes,
            ClearDocumentPropertiesOptions options = null);

        GetDocumentPropertiesResult GetDocumentProperties(GetDocumentPropertiesOptions options = null);

        SaveWorkbookResult SaveWorkbook(SaveWorkbookOptions options = null);

        /// <summary>
        /// Has no path parameter, so any destination has to travel in SaveWorkbookAsOptions. It
        /// shares SaveWorkbookResult with SaveWorkbook.
        /// </summary>
        SaveWorkbookResult SaveWorkbookAs(
            SaveWorkbookAsOptions options = null);

        /// <summary>
        /// The zoom is a plain int, and the options may be null.
        /// </summary>
        SetSheetZoomResult SetSheetZoom(int zoom, SetSheetZoomOptions options = null);

        SimpleSuccessResponse SetGridlinesDisplay(
            bool display,
            GridlinesOptions options = null);

        GetHiddenContentResult GetHiddenContent(GetHiddenContentOptions options = null);

        AddFilterResult AddFilter(
            RangeReferenceAddress address,
            AddFilterOptions options = null);

        GetFilterResult GetFilter(RangeReferenceAddress address);

        ClearFilterResult ClearFilter(
            RangeReferenceAddress address,
            ClearFilterOptions options = null);

        /// <summary>
        /// ValidationOptions has no default, so every call must pass one.
        /// </summary>
        AddValidationResult AddValidation(
            RangeReferenceAddress address,
            ValidationOptions validation);

        DeleteValidationResult DeleteValidation(RangeReferenceAddress address);

        /// <summary>
        /// CreateDataTableOptions is required, and the result is only a SimpleSuccessResponse.
        /// </summary>
        SimpleSuccessResponse CreateDataTable(CreateDataTableOptions options);
    }
}
