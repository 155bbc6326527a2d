using System;
using System.Collections.Generic;
using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Represents options used when opening a workbook.
    /// </summary>
    public class OpenWorkbookOptions
    {
        /// <summary>
        /// Update External Links
        /// </summary>
        public int UpdateLinks { get; set; }

        /// <summary>
        /// Display alerts such as save prompts or errors.
        /// </summary>
        public bool DisplayAlerts { get; set; } = true;
    }

    /// <summary>
    /// Represents options for clearing document properties from a workbook.
    /// </summary>
    public class ClearDocumentPropertiesOptions
    {
        /// <summary>
        /// Gets the name of the workbook whose document properties should be cleared.
        /// If <c>null</c> or empty, the active workbook is used.
        /// </summary>
        public string? WorkbookName { get; set; }
    }

    /// <summary>
    /// Represents the result of a clear document properties operation.
    /// </summary>
    public class ClearDocumentPropertiesResult
    {
        /// <summary>
        /// Indicates whether the document properties were cleared successfully.
        /// </summary>
        [JsonProperty("success")]
        public bool Success { get; }

        /// <summary>
        /// An error message describing why the operation failed.
        /// This property is <c>null</c> if the operation succeeded.
        /// </summary>
        [JsonProperty("error", NullValueHandling = NullValueHandling.Ignore)]
        public string? Error { get; }

        /// <summary>
        /// Gets the names of document property types that could not be cleared.
        /// </summary>
        [JsonProperty("invalidPropertyTypes", NullValueHandling = NullValueHandling.Ignore)]
        public string[]? InvalidPropertyTypes { get; }

        /// <summary>
        /// Private constructor; Succeeded and Failed keep Error null on success and the
        /// property-type list null on failure.
        /// </summary>
        private ClearDocumentPropertiesResult(bool success, string? error, string[]? invalidPropertyTypes)
        {
            Success = success;
            Error = error;
            InvalidPropertyTypes = invalidPropertyTypes;
        }

        /// <summary>
        /// Creates a successful result.
        /// </summary>
        /// <param name="invalidPropertyTypes">
        /// Optional list of property types that could not be cleared (e.g. "BuiltIn", "Custom", "ContentType"). 
        /// </param>
        public static ClearDocumentPropertiesResult Succeeded(string[]? invalidPropertyTypes = null) => new ClearDocumentPropertiesResult(true, null, invalidPropertyTypes);

        /// <summary>
        /// Creates a failed result containing an error message.
        /// </summary>
        /// <param name="error">
        /// A message describing why the operation failed.
        /// </param>
        public static ClearDocumentPropertiesResult Failed(string error) => new ClearDocumentPropertiesResult(false, error, null);
    }
        
    /// <summary>
    /// Represents options for retrieving document properties from a workbook.
    /// </summary>
    public class GetDocumentPropertiesOptions
    {
        /// <summary>
        /// Gets the name of the workbook to inspect.
        /// If <c>null</c> or empty, the active workbook is used.
        /// </summary>
        public string? WorkbookName { get; set; }
    }

    /// <summary>
    /// Represents a document property retrieved from a workbook.
    /// Workbook document properties contain metadata about the workbook
    /// such as author, title, or custom metadata.
    /// </summary>
    public class WorkbookDocumentProperty
    {
        /// <summary>
        /// Gets the name of the document property.
        /// Examples include "Author", "Title", or custom property names.
        /// </summary>
        [JsonProperty("name")]
        public string Name { get; }

        /// <summary>
        /// Gets the value of the document property.
        /// The value type depends on the property and may be a string,
        /// number, date, or other supported metadata type.
        /// </summary>
        [JsonProperty("value")]
        public object? Value { get; }

        /// <summary>
        /// Initializes a new instance of the <see cref="WorkbookDocumentProperty"/> class.
        /// </summary>
        /// <param name="name">The name of the document property.</param>
        /// <param name="value">The value of the document property.</param>
        public WorkbookDocumentProperty(string name, object value)
        {
            // Value is stored as given; its runtime type decides how Json.NET writes it.
            Name = name;
            Value = value;
        }
    }

    /// <summary>
    /// Represents the result of a GetDocumentProperties operation.
    /// </summary>
    public class GetDocumentPropertiesResult
    {
        /// <summary>
        /// Indicates whether the document properties were retrieved successfully.
        /// </summary>
        [JsonProperty("success")]
        public bool Success { get; }

        /// <summary>
        /// Gets the built-in document properties of the workbook.
        /// These properties correspond to Excel's standard metadata fields
        /// such as Author, Title, Keywords, and Category.
        /// </summary>
        [JsonProperty("builtInProperties")]
        public List<WorkbookDocumentProperty>? BuiltInProperties { get; }

        /// <summary>
        /// Gets the custom document properties defined in the workbook.
        /// Custom document properties are user-defined metadata fields
        /// that may contain workflow, classification, or system-specific information.
        /// </summary>
        [JsonProperty("customProperties")]
        public List<WorkbookDocumentProperty>? CustomProperties { get; }

        /// <summary>
        /// Gets the content type–related document properties from the underlying OOXML file.
        /// These properties describe the workbook's file format and content characteristics
        /// such as <c>ContentType</c>, <c>Version</c>, and related package metadata.
        /// </summary>
        [JsonProperty("contentTypeProperties")]
        public List<WorkbookDocumentProperty>? ContentTypeProperties { get; }

        /// <summary>
        /// An error message describing why the operation failed.
        /// This property is <c>null</c> if the operation succeeded.
        /// </summary>
        [JsonProperty("error", NullValueHandling = NullValueHandling.Ignore)]
        public string? Error { get; }

        /// <summary>
        /// Private constructor; the factories keep the three lists null whenever Error is set.
        /// </summary>
        private GetDocumentPropertiesResult(
            bool success,
            List<WorkbookDocumentProperty>? builtInProperties,
            List<WorkbookDocumentProperty>? customProperties,
            List<WorkbookDocumentProperty>? contentTypeProperties,
            string? error
        )
        {
            // The lists carry no NullValueHandling attribute, so a failed result still writes them
            // as explicit nulls in the JSON.
            Success = success;
            BuiltInProperties = builtInProperties;
            CustomProperties = customProperties;
            ContentTypeProperties = contentTypeProperties;
            Error = error;
        }

        /// <summary>
        /// Creates a successful result containing document properties.
        /// </summary>
        /// <param name="builtInProperties">The built-in document properties of the workbook.</param>
        /// <param name="customProperties">The custom document properties defined in the workbook.</param>
        /// <param name="contentTypeProperties">The properties from the Use for getting content type metadata card.</param>
        public static GetDocumentPropertiesResult Succeeded(
            List<WorkbookDocumentProperty> builtInProperties,
            List<WorkbookDocumentProperty> customProperties,
            List<WorkbookDocumentProperty> contentTypeProperties
        ) => new GetDocumentPropertiesResult(true, builtInProperties, customProperties, contentTypeProperties, null);

        /// <summary>
        /// Creates a failed result containing an error message.
        /// </summary>
        /// <param name="error">
        /// A message describing why the operation failed.
        /// </param>
        public static GetDocumentPropertiesResult Failed(string error) => new GetDocumentPropertiesResult(false, null, null, null, error);
    }
}
