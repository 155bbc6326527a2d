namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Options for retrieving circular reference information from a workbook.
    /// </summary>
    public class GetCircularReferencesOptions
    {
        /// <summary>
        /// Gets the name of the workbook to inspect.
        /// If <c>null</c> or empty, the active workbook is used.
        /// </summary>
        public string? WorkbookName { get; set; }
    }

    /// <summary>
    /// Represents iterative calculation settings for the application.
    /// </summary>
    public class IterativeCalculationInfo
    {
        /// <summary>
        /// Indicates whether Excel's iterative calculation option is enabled.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("enabled")]
        public bool Enabled { get; set; }

        /// <summary>
        /// The maximum number of calculation iterations allowed.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("maxIterations")]
        public int MaxIterations { get; set; }

        /// <summary>
        /// The maximum allowable change permitted between iterations
        /// before calculation is deemed stable.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("maxChange")]
        public double MaxChange { get; set; }
    }

    /// <summary>
    /// Represents circular reference information on a specific worksheet.
    /// </summary>
    public class WorksheetCircularReferences
    {
        /// <summary>
        /// The name of the worksheet in which the circular references were found.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("worksheetName")]
        public string WorksheetName { get; set; }

        /// <summary>
        /// The A1-style address of the circular reference within the worksheet.
        /// Example: "A1", "$B$5".
        /// </summary>
        [Newtonsoft.Json.JsonProperty("address")]
        public string Address { get; set; }
    }

    /// <summary>
    /// Represents the aggregated circular reference information for a workbook.
    /// </summary>
    public class GetCircularReferencesResult
    {
        /// <summary>
        /// Indicates whether the request to retrieve circular reference
        /// information completed successfully.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("success")]
        public bool Success { get; }

        /// <summary>
        /// An error message describing why the request failed.
        /// This property is <c>null</c> if the request succeeded.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("error", NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Error { get; }

        /// <summary>
        /// Information about the application's iterative calculation settings.
        /// This may be <c>null</c> if the request failed.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("iterativeCalculation", NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
            public IterativeCalculationInfo IterativeCalculation { get; }

        /// <summary>
        /// A list of worksheets containing detected circular references.
        /// This may be <c>null</c> if no circular references were found
        /// or if the request failed.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("circularReferences", NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public WorksheetCircularReferences[] CircularReferences { get; }

        /// <summary>
        /// Private constructor; instances come only from Succeeded or Failed, so Success and Error
        /// are always set together.
        /// </summary>
        private GetCircularReferencesResult(
            bool success,
            IterativeCalculationInfo iterativeCalculation,
            WorksheetCircularReferences[] circularReferences,
            string error
        )
        {
            // Get-only properties keep the result fixed once it is built; JSON output still
            // includes them.
            Success = success;
            IterativeCalculation = iterativeCalculation;
            CircularReferences = circularReferences;
            Error = error;
        }

        /// <summary>
        /// Creates a successful result containing circular reference data.
        /// </summary>
        /// <param name="iterativeCalculation">
        /// Information about the application's iterative calculation settings.
        /// </param>
        /// <param name="circularReferences">
        /// The list of circular references found in the workbook, if any.
        /// </param>
        public static GetCircularReferencesResult Succeeded(
            IterativeCalculationInfo iterativeCalculation,
            WorksheetCircularReferences[] circularReferences
        )
        {
            // Error is null on success, so NullValueHandling.Ignore drops "error" from the JSON.
            return new GetCircularReferencesResult(
                true,
                iterativeCalculation,
                circularReferences,
                null
            );
        }

        /// <summary>
        /// Creates a failed result containing an error message.
        /// </summary>
        /// <param name="error">
        /// A message describing why the request failed.
        /// </param>
        public static GetCircularReferencesResult Failed(string error)
        {
            // Both payload fields are null on failure and are therefore left out of the JSON,
            // leaving only "success" and "error".
            return new GetCircularReferencesResult(
                false,
                null,
                null,
                error
            );
        }
    }
}
