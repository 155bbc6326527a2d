using BelreVo.Platform.Application.ICS.Core;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Text;

namespace BelreVo.Platform.Application.ICS.Application
{
    /// <summary>
    /// A view model that aids views in tracking the validity of their data.
    /// </summary>
    public class InputValidator : ObservableObject, IDataErrorInfo
    {
        #region validation function delegate
        /// <summary>
        /// Validation function for a single column.
        /// </summary>
        /// <returns>The resultant error message if an error exists, else null or string.Empty.</returns>
        private delegate string ValidationDelegate();
        #endregion

        /// <summary>
        /// The map between a column and its validation function.
        /// </summary>
        private readonly IDictionary<string, ValidationDelegate> _validationFunctions = new Dictionary<string, ValidationDelegate>();

        /// <summary>
        /// Encapsulates the result of the Error property. That result is a concatenation of
        /// all validation function results.
        /// </summary>
        private readonly ComputedProperty<string> _error;

        /// <summary>
        /// Initializes a new instance of the <see cref="InputValidator"/> class.
        /// </summary>
        public InputValidator()
        {
            _error = ComputeProperty("Error", ComputeError);
        }


        /// <summary>
        /// Registers a validation function.
        /// </summary>
        /// <param name="columnName">Name of the column.</param>
        /// <param name="validationFunction">The validation function.</param>
        public void RegisterValidationField(string columnName, Func<string> validationFunction)
        {
            // Registering an existing column name replaces its earlier function, so each column
            // has at most one validator.
            if (_validationFunctions.ContainsKey(columnName))
                _validationFunctions[columnName] = new ValidationDelegate(validationFunction);
            else
                _validationFunctions.Add(columnName, new ValidationDelegate(validationFunction));
        }


        /// <summary>
        /// Unregisters a validation function
        /// </summary>
        /// <param name="columnName">Name of the column to unregister.</param>
        public void UnregisterValidationField(string columnName)
        {
            // Removing a name that was never registered is a no-op rather than an error.
            _validationFunctions.Remove(columnName);
        }

        #region IDataErrorInfo Interface Impl

        /// <summary>
        /// Computes the result of the Error property. The Error property is a concatenation
        /// of result of each validation function.
        /// </summary>
        /// <returns>All error messages from the validation functions, one per line.</returns>
        private string ComputeError()
        {
            var result = new StringBuilder();

            // Dictionary order is not guaranteed, so the lines of the combined error may not
            // follow registration order.
            foreach (var func in _validationFunctions.Values)
            {
                string error = func();
                // Null or empty results count as valid and add no line; for example two failures
                // "A" and "B" give "A", newline, "B", newline, with a trailing line break.
                if (!String.IsNullOrEmpty(error))
                    result.AppendLine(error);
            }

            return result.ToString();
        }

        /// <summary>
        /// Gets the error message for the specified column name.
        /// </summary>
        public string this[string columnName]
        {
            get
            {
                // Asking about an unregistered column throws, so every bound property must be
                // registered before the view first validates it.
                if (!_validationFunctions.ContainsKey(columnName))
                    throw new KeyNotFoundException("Tried to validate a property that has not been registered");

                // The combined Error is refreshed on every per-column query, so a change to one
                // field also updates the summary that views bind to.
                _error.Recompute();
                return _validationFunctions[columnName]();
            }
        }

        /// <summary>
        /// Gets a message that describes any validation errors for this object.
        /// </summary>
        public string Error
        {
            get
            {
                _error.Recompute();
                return _error.Value;
            }
        }
        #endregion
    }

}
