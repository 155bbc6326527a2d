/*
 * Defines the reply and option types for remote Excel operations. Each operation reply derives
 * from SimpleSuccessResponse and only passes its success flag and optional error to the base
 * constructor. Every reply therefore serializes to the same JSON shape. The option classes carry
 * the workbook, sheet, password and validation parameters that requests supply. Only
 * ProtectSheetOptions and UnprotectSheetOptions pin their JSON names with attributes.
 */
using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Adds no members, only a distinct type name. Calling it with false and "bad range" serializes
    /// to {"success":false,"error":"bad range"}, and calling it with true alone gives
    /// {"success":true}.
    /// </summary>
    public class InsertRangeResult : SimpleSuccessResponse
    {
        public InsertRangeResult(bool isSuccess, string error = null) : base(isSuccess, error)
        {
        }
    }
    public class DeleteRangeResult : SimpleSuccessResponse
    {
        public DeleteRangeResult(bool isSuccess, string error = null) : base(isSuccess, error)
        {
        }
    }
    public class MoveRangeResult : SimpleSuccessResponse
    {
        public MoveRangeResult(bool isSuccess, string error = null) : base(isSuccess, error)
        {
        }
    }
    public class HideRowsResult : SimpleSuccessResponse
    {
        public HideRowsResult(bool isSuccess, string error = null) : base(isSuccess, error)
        {
        }
    }
    public class HideColumnsResult : SimpleSuccessResponse
    {
        public HideColumnsResult(bool isSuccess, string error = null) : base(isSuccess, error)
        {
        }
    }
    public class ShowRowsResult : SimpleSuccessResponse
    {
        public ShowRowsResult(bool isSuccess, string error = null) : base(isSuccess, error)
        {
        }
    }
    public class ShowColumnsResult : SimpleSuccessResponse
    {
        public ShowColumnsResult(bool isSuccess, string error = null) : base(isSuccess, error)
        {
        }
    }
    public class SortRangeResult : SimpleSuccessResponse
    {
        public SortRangeResult(bool isSuccess, string error = null) : base(isSuccess, error)
        {
        }
    }
    public class GroupRowsResult : SimpleSuccessResponse
    {
        public GroupRowsResult(bool isSuccess, string error = null) : base(isSuccess, error)
        {
        }
    }
    public class UngroupRowsResult : SimpleSuccessResponse
    {
        public UngroupRowsResult(bool isSuccess, string error = null) : base(isSuccess, error)
        {
        }
    }
    public class GroupColumnsResult : SimpleSuccessResponse
    {
        public GroupColumnsResult(bool isSuccess, string error = null) : base(isSuccess, error)
        {
        }
    }
    public class UngroupColumnsResult : SimpleSuccessResponse
    {
        public UngroupColumnsResult(bool isSuccess, string error = null) : base(isSuccess, error)
        {
        }
    }
    public class AddValidationResult : SimpleSuccessResponse
    {
        public AddValidationResult(bool isSuccess, string error = null) : base(isSuccess, error)
        {
        }
    }
    public class DeleteValidationResult : SimpleSuccessResponse
    {
        public DeleteValidationResult(bool isSuccess, string error = null) : base(isSuccess, error)
        {
        }
    }
    public class AddFilterResult : SimpleSuccessResponse
    {
        public AddFilterResult(bool isSuccess, string error = null) : base(isSuccess, error)
        {
        }
    }
    public class ClearFilterResult : SimpleSuccessResponse
    {
        public ClearFilterResult(bool isSuccess, string error = null) : base(isSuccess, error)
        {
        }
    }
    /// <summary>
    /// Shared base for every operation reply in this file. Both properties are get-only and set
    /// once in the constructor, so a reply cannot change after it is built.
    /// </summary>
    public class SimpleSuccessResponse
    {
        [JsonProperty("success")]
        public bool Success { get; }
        
        /// <summary>
        /// When the error is null, which is the default when a caller passes only the flag, the
        /// JSON leaves out the "error" key.
        /// </summary>
        [JsonProperty("error", NullValueHandling = NullValueHandling.Ignore)]
        public string Error { get; }
        public SimpleSuccessResponse(bool isSuccess, string error = null)
        {
            Success = isSuccess;
            Error = error;
        }
    }
    /// <summary>
    /// Has no JsonProperty attribute, so its JSON name comes from the serializer's settings rather
    /// than a fixed camelCase key.
    /// </summary>
    public class SetWorksheetVisibilityOptions
    {
        public string WorkbookName { get; set; }
    }
    /// <summary>
    /// Type, AlertStyle and Operator are typed as object, so they accept any value, such as an enum
    /// member or a number. The nullable flags keep null apart from an explicit false.
    /// </summary>
    public class ValidationOptions
    {
        public object Type { get; set; }
        public object AlertStyle { get; set; }
        public object Operator { get; set; }
        public string Formula1 { get; set; }
        public string Formula2 { get; set; }
        public string ErrorMessage { get; set; }
        public string ErrorTitle { get; set; }
        public bool? IgnoreBlank { get; set; }
        public bool? InCellDropdown { get; set; }
        public string InputMessage { get; set; }
        public string InputTitle { get; set; }
        public bool? ShowError { get; set; }
        public bool? ShowInput { get; set; }
    }
    /// <summary>
    /// Has the same three fields and JSON keys as UnprotectSheetOptions, but the two are separate
    /// types.
    /// </summary>
    public class ProtectSheetOptions
    {
        [JsonProperty("workbookName")]
        public string WorkbookName { get; set; }
        [JsonProperty("sheetName")]
        public string SheetName { get; set; }
        [JsonProperty("password")]
        public string Password { get; set; }
    }
    /// <summary>
    /// Mirrors ProtectSheetOptions field for field and key for key.
    /// </summary>
    public class UnprotectSheetOptions
    {
        [JsonProperty("workbookName")]
        public string WorkbookName { get; set; }
        [JsonProperty("sheetName")]
        public string SheetName { get; set; }
        [JsonProperty("password")]
        public string Password { get; set; }
    }
}
