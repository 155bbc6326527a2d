using System.Collections.Generic;
using Newtonsoft.Json;

namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Spreadsheet
{
    /// <summary>
    /// Options for extracting Spreadsheet worksheets as Base64 files.
    /// </summary>
    public class GetWorksheetsAsBase64Options
    {
        /// <summary>
        /// The name of the workbook. If not specified, all open workbooks will be extracted.
        /// </summary>
        public string WorkbookName { get; set; }

        /// <summary>
        /// The list of sheet names to extract. If not specified, all sheets will be extracted.
        /// </summary>
        public IList<string> SheetNames { get; set; }
    }

    /// <summary>
    /// Represents the options for performing a spell check operation.
    /// </summary>
    public class SpellCheckOptions
    {
        /// <summary>
        /// Gets or sets the custom dictionary to use for spell checking.
        /// </summary>
        [JsonProperty("customDictionary")]
        public IEnumerable<string> CustomDictionary { get; set; }

        /// <summary>
        /// Gets or sets the name of the workbook to spell check. If not provided, spell checks all workbooks.
        /// </summary>
        [JsonProperty("workbookName")]
        public string WorkbookName { get; set; }

        /// <summary>
        /// Gets or sets the names of the worksheets to check. If not provided, checks all sheets.
        /// </summary>
        [JsonProperty("worksheetNames")]
        public IEnumerable<string> WorksheetNames { get; set; }

        /// <summary>
        /// Gets or sets the spell check settings.
        /// </summary>
        [JsonProperty("settings")]
        public SpellCheckSettings Settings { get; set; }
    }

    /// <summary>
    /// Represents settings for the spell check operation.
    /// </summary>
    public class SpellCheckSettings
    {
        /// <summary>
        /// Gets or sets a value indicating whether to ignore all caps words.
        /// </summary>
        [JsonProperty("ignoreCaps")]
        public bool? IgnoreCaps { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether to ignore mixed digits.
        /// </summary>
        [JsonProperty("ignoreMixedDigits")]
        public bool? IgnoreMixedDigits { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether to ignore file names.
        /// </summary>
        [JsonProperty("ignoreFileNames")]
        public bool? IgnoreFileNames { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether to suggest main words only.
        /// </summary>
        [JsonProperty("suggestMainOnly")]
        public bool? SuggestMainOnly { get; set; }

        /// <summary>
        /// Gets or sets the dictionary language identifier (4-byte value, e.g. 1033 for US English).
        /// </summary>
        [JsonProperty("dictLang")]
        public int? DictLang { get; set; }

        /// <summary>
        /// Gets or sets the path to the custom dictionary file.
        /// </summary>
        [JsonProperty("customDictionaryPath")]
        public string CustomDictionaryPath { get; set; }
    }

    /// <summary>
    /// Represents a correction applied during spell check.
    /// </summary>
    public class SpellCheckCorrection
    {
        /// <summary>
        /// Gets or sets the sheet name where the correction was applied.
        /// </summary>
        [JsonProperty("sheet")]
        public string SheetName { get; }

        /// <summary>
        /// Gets or sets the cell reference where the correction was applied.
        /// </summary>
        [JsonProperty("cell")]
        public string CellReference { get; }

        /// <summary>
        /// Gets or sets the original word that was corrected.
        /// </summary>
        [JsonProperty("originalWord")]
        public string OriginalWord { get; }

        /// <summary>
        /// Gets or sets the corrected word.
        /// </summary>
        [JsonProperty("correctedWord")]
        public string CorrectedWord { get; }

        /// <summary>
        /// Construction is the only way to set these values. Despite the "Gets or sets" summaries,
        /// each property is get-only.
        /// </summary>
        public SpellCheckCorrection(
            string sheetName,
            string cellReference,
            string originalWord,
            string correctedWord)
        {
            SheetName = sheetName;
            CellReference = cellReference;
            OriginalWord = originalWord;
            CorrectedWord = correctedWord;
        }
    }

    /// <summary>
    /// Represents the result of a spell check operation.
    /// </summary>
    public class SpellCheckResult
    {
        /// <summary>
        /// Gets a value indicating whether the spell check was successful.
        /// </summary>
        [JsonProperty("success")]
        public bool Success { get; private set; }

        /// <summary>
        /// Gets the error message if the operation failed.
        /// </summary>
        [JsonProperty("error", NullValueHandling = NullValueHandling.Ignore)]
        public string Error { get; private set; }

        /// <summary>
        /// Gets the list of corrections that were applied.
        /// </summary>
        [JsonProperty("appliedCorrections", NullValueHandling = NullValueHandling.Ignore)]
        public IEnumerable<SpellCheckCorrection> AppliedCorrections { get; private set; }

        /// <summary>
        /// Gets the list of spelling errors that were found.
        /// </summary>
        [JsonProperty("spellingErrors", NullValueHandling = NullValueHandling.Ignore)]
        public IEnumerable<SpellingError> SpellingErrors { get; private set; }

        /// <summary>
        /// The private constructor forces use of CreateSuccess or CreateError, so Success always
        /// agrees with which of the two sets of fields is filled.
        /// </summary>
        private SpellCheckResult()
        {
        }

        /// <summary>
        /// Null collections are kept as null, and NullValueHandling.Ignore then leaves those keys
        /// out of the JSON. An empty collection is written as [].
        /// </summary>
        public static SpellCheckResult CreateSuccess(
            IEnumerable<SpellCheckCorrection> appliedCorrections,
            IEnumerable<SpellingError> spellingErrors)
        {
            return new SpellCheckResult
            {
                Success = true,
                AppliedCorrections = appliedCorrections,
                SpellingErrors = spellingErrors
            };
        }

        /// <summary>
        /// An error result never carries corrections or spelling errors, so only success and error
        /// appear in its JSON.
        /// </summary>
        public static SpellCheckResult CreateError(string error)
        {
            return new SpellCheckResult
            {
                Success = false,
                Error = error
            };
        }
    }

    /// <summary>
    /// Represents a spelling error found in the Excel content.
    /// </summary>
    public class SpellingError
    {
        /// <summary>
        /// Gets or sets the sheet name where the error was found.
        /// </summary>
        [JsonProperty("sheet")]
        public string SheetName { get; }

        /// <summary>
        /// Gets or sets the cell reference where the error was found.
        /// </summary>
        [JsonProperty("cell")]
        public string CellReference { get; }

        /// <summary>
        /// Gets or sets the word that was flagged as a spelling error.
        /// </summary>
        [JsonProperty("flaggedWord")]
        public string FlaggedWord { get; }

        /// <summary>
        /// Gets or sets the context of the error.
        /// </summary>
        [JsonProperty("context")]
        public string Context { get; }

        /// <summary>
        /// Context has no NullValueHandling setting, so a null context is written as an explicit
        /// JSON null and is not omitted.
        /// </summary>
        public SpellingError(
            string sheetName,
            string cellReference,
            string flaggedWord,
            string context)
        {
            SheetName = sheetName;
            CellReference = cellReference;
            FlaggedWord = flaggedWord;
            Context = context;
        }
    }
}
