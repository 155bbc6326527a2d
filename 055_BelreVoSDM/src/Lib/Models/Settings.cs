using System;
using System.ComponentModel;

namespace BelreVo.SDM.Lib.Models
{
    /// <summary>
    /// Export settings for the Word Automation
    /// </summary>
    public class Settings : IDataErrorInfo
    {
        /// <summary>
        /// Flags whether all settings are in a valid state
        /// </summary>
        public bool IsValid
        {
            get
            {
                // A property counts as valid when GetValidationError returns null. One property
                // with an error makes the whole settings object invalid.
                foreach (string PropertyName in ValidatedProperties)
                {
                    if (GetValidationError(PropertyName) != null)
                        return false;
                }
                return true;
            }
        }

        #region IDataErrorInfo Members

        /// <summary>
        /// The object-level error is always null, so only per-property errors are ever reported to
        /// bindings.
        /// </summary>
        string IDataErrorInfo.Error => null;

        /// <summary>
        /// Validation for given property
        /// </summary>
        /// <param name="propertyName">Name of the property to validate</param>
        /// <returns>null or an error message string</returns>
        string IDataErrorInfo.this[string propertyName] => GetValidationError(propertyName);
        #endregion

        #region Export Settings Properties
        /// <summary>
        /// Determines if the amounts should be displayed in negative parantheses
        /// </summary>
        public bool ExportNegative { get; set; }

        public bool TableSearchOption { get; set; }

        /// <summary>
        /// Determines if linking to table text should be turned on.
        /// </summary>
        public bool LinkTableText { get; set; }

        public bool SearchTableWithKeyWords { get; set; }

        public string TableKeyWords { get; set; }

        /// <summary>
        /// Determines if linking should attempt to create link based on contents 
        /// </summary>
        public bool AttemptNumeric { get; set; }

        #endregion

        #region Private

        /// <summary>
        /// Property names that validation is performed on
        /// </summary>
        private static readonly string[] ValidatedProperties =
        {
             "ExportNegative",
             "LinkTableText",
             "TableSearchOption",
            "SearchTableWithKeyWords",
            "TableKeyWords",
            "AttemptNumeric"
        };

        /// <summary>
        /// Validates the given settings property
        /// </summary>
        /// <param name="propertyName">Property to validate</param>
        /// <returns>null or an error message string</returns>
        private string GetValidationError(string propertyName)
        {
            //Return no error when the given property isn't validated
            if (Array.IndexOf(ValidatedProperties, propertyName) < 0) return null;

            // Null means no error, which IDataErrorInfo consumers treat as valid.
            string Error = null;

            switch (propertyName)
            {
                case "ExportNegative":

                    break;

                case "TableSearchOption":

                    break;

                case "LinkTableText":

                    break;

                case "SearchTableWithKeyWords":

                    break;

                case "TableKeyWords":

                    break;

                case "AttemptNumeric":

                    break;
            }

            return Error;
        }
        #endregion
    }
}
