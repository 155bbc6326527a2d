/*
 * Tracks the one operation it believes is open and reports Start/End pairs that don't line up.
 * StartCheck records the new operation, and first reports if one is already open. EndCheck
 * compares the ending ID against the open operation, reports a missing, mismatched or failed end,
 * and then always clears it. StartError reports a failed start. Each report is merged from small
 * field dictionaries, nested as JSON under a single key, always written as a warning, and also
 * sent as a usage event unless logging was turned off.
 */
namespace BelreVo.Utilities.Atlas.Settings.CompletionLogging
{
    using System.Collections.Generic;
    using System.Linq;
    using Newtonsoft.Json;

    /// <summary>
    /// Reports information about discrepancies regarding Start/End operation pairs
    /// </summary>
    public class ConsistencyChecker
    {
        /// <summary>
        /// The enum name is written as a string into the issueType field of each report.
        /// </summary>
        private enum InconsistencyType
        {
            StartWithCurrentOperation,
            StartError,
            EndNoCurrentOperation,
            EndDoesntMatchCurrent,
            EndError,
        }

        /// <summary>
        /// Only one operation is held, not a stack, so nested starts are not modelled; null means
        /// nothing is open.
        /// </summary>
        private OperationData _currentOperation;

        /// <summary>
        /// Gates only the usage event; SendLog writes the warning either way.
        /// </summary>
        private bool _shouldLog;

        private const string DiagnosticEventName = "CompletionDiagnostics";
        private const string InconsistencyTypeFieldName = "issueType";
        private const string CompletionFieldNamePrefix = "completion";

        public ConsistencyChecker(bool shouldLog = true)
        {
            _shouldLog = shouldLog;
        }

        /// <summary>
        /// Used in unit testing to avoid actually logging messages
        /// </summary>
        public void SuppressClpLogging()
        {
            _shouldLog = false;
        }

        public void StartCheck(OperationData operation, int currentLevel)
        {
            try
            {
                // The throw is caught below and logged, so a null operation leaves the tracked
                // operation unchanged.
                if (operation == null)
                {
                    throw new System.ArgumentNullException("operation");
                }

                // The report is sent before the replacement so that it can still include the older
                // operation's fields, under the "current" prefix.
                if (_currentOperation != null)
                {
                    ComposeAndSendConsistencyLog(InconsistencyType.StartWithCurrentOperation, newOperation: operation, currentLevel: currentLevel);
                }

                _currentOperation = operation;
            }
            catch (System.Exception ex)
            {
                Log.Error(ex);
            }
        }

        public void EndCheck(string id, string errorMessage)
        {
            try
            {
                // The checks run in order: no open operation, then an ID mismatch, then an error
                // on a matching end. A matching end with no error sends nothing.
                if (_currentOperation == null)
                {
                    ComposeAndSendConsistencyLog(InconsistencyType.EndNoCurrentOperation, errorMessage, endId: id);
                }
                else if (_currentOperation.OperationId != id)
                {
                    ComposeAndSendConsistencyLog(InconsistencyType.EndDoesntMatchCurrent, errorMessage, endId: id);
                }
                else if (errorMessage != null)
                {
                    ComposeAndSendConsistencyLog(InconsistencyType.EndError, errorMessage, endId: id);
                }
            }
            catch (System.Exception ex)
            {
                Log.Error(ex);
            }
            finally
            {
                // Clearing in finally means that even a mismatched or failing end closes the
                // tracked operation.
                _currentOperation = null;
            }
        }

        /// <summary>
        /// The operation may be null when the failure came before it was built; FieldsFromOperation
        /// then adds no "new" fields.
        /// </summary>
        public void StartError(OperationData operation, string errorMessage, int currentLevel)
        {
            try
            {
                ComposeAndSendConsistencyLog(InconsistencyType.StartError, errorMessage, newOperation: operation, currentLevel: currentLevel);
            }
            catch (System.Exception ex)
            {
                Log.Error(ex);
            }
        }

        /// <summary>
        /// Puts the fields at the top level instead of nesting them as JSON. On a duplicate key,
        /// the fields given here win over those of the current operation.
        /// </summary>
        private void LogEndDiagnostics(string endId, InconsistencyType type, string errorMessage = null)
        {
            var dict = new Dictionary<string, string>
            {
                {"inconsistencyType", type.ToString()},
                {"endOperationId", endId}
            };

            if (errorMessage != null)
            {
                dict.Add("ErrMsg", errorMessage);
            }

            dict = MergeDictionaries(dict, CurrentOperationLogFields());
            this.SendLog(dict);
        }

        private void ComposeAndSendConsistencyLog(InconsistencyType type, string errorMessage = null, string endId = null,
            OperationData newOperation = null, int? currentLevel = null)
        {
            // Returning null for a missing value lets MergeDictionaries drop that field entirely.
            Dictionary<string, string> LogField(string key, string valueOrNull) =>
                valueOrNull == null ? null : new Dictionary<string, string> { { key, valueOrNull } };

            var logFields = MergeDictionaries(
                LogField(InconsistencyTypeFieldName, type.ToString()),
                LogField("endId", endId),
                LogField("currentLevel", currentLevel?.ToString()),
                NewOperationLogFields(newOperation),
                CurrentOperationLogFields());

            var mainFields = new Dictionary<string, string>();

            if (errorMessage != null)
            {
                mainFields.Add("ErrMsg", errorMessage);
            }

            // All the detail fields travel as one string value, so the usage event carries at most
            // the ErrMsg and completion keys.
            mainFields.Add(CompletionFieldNamePrefix, "@JSON:" + JsonConvert.SerializeObject(logFields));

            this.SendLog(mainFields);
        }

        /// <summary>
        /// On a duplicate key the first dictionary listed wins. For example, {a:1} merged with
        /// {a:2} gives {a:1}. Null dictionaries are skipped.
        /// </summary>
        private static Dictionary<string, string> MergeDictionaries(
            params Dictionary<string, string>[] dictionaries) =>
                dictionaries
                    .Where(dict => dict != null)
                    .SelectMany(dict => dict)
                    .ToLookup(pair => pair.Key, pair => pair.Value)
                    .ToDictionary(group => group.Key, group => group.First());

        private Dictionary<string, string> NewOperationLogFields(OperationData operation) =>
            FieldsFromOperation(operation, "new");

        private Dictionary<string, string> CurrentOperationLogFields() =>
            FieldsFromOperation(_currentOperation, "current");

        /// <summary>
        /// With the moniker "current", the keys become currentOperationName, currentOperationId and
        /// so on. StartTime uses the round-trip "o" format.
        /// </summary>
        private static Dictionary<string, string> FieldsFromOperation(OperationData operation, string operationMoniker)
        {
            if (operation == null)
            {
                return new Dictionary<string, string>();
            }

            var prefix = operationMoniker + "Operation";

            return new Dictionary<string, string>
            {
                {prefix + "Name", operation.Name},
                {prefix + "StartTime", operation.StartTime.ToString("o")},
                {prefix + "ActionId", operation.ActionId},
                {prefix + "CoiComponent", operation.CoiComponentProgId},
                {prefix + "Level", operation.Level.ToString()},
                {prefix + "Id", operation.OperationId},
            };
        }

        private void SendLog(Dictionary<string, string> logFields)
        {
            Log.Warn("Completion Logging issue. Diagnostics: " + JsonConvert.SerializeObject(logFields));
            if (_shouldLog)
            {
                Log.Usage(DiagnosticEventName, logFields);
            }
        }
    }
}
