using System;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model.DocumentsManager
{
    /// <summary>
    ///     Result of a document load operation.
    /// </summary>
    public sealed class DocumentLoadResult
    {
        #region Private Fields

        /// <summary>
        ///     Flag whether the document was loaded.
        /// </summary>
        private readonly bool _succeeded;

        /// <summary>
        ///     Warning if result was a success, but with a warning.
        /// </summary>
        private readonly string _warning;

        /// <summary>
        ///     Warning details if result was a success, but with a warning.
        /// </summary>
        private readonly string _warningDetails;

        /// <summary>
        ///     Exception if there was a failure.
        /// </summary>
        private readonly Exception _exception;

        #endregion

        #region Public Properties

        /// <summary>
        ///     Flag whether the document was loaded.
        /// </summary>
        public bool Succeeded
        {
            get { return _succeeded; }
        }

        /// <summary>
        ///     Warning if result was a success, but with a warning.
        /// </summary>
        public string Warning
        {
            get { return _warning; }
        }

        /// <summary>
        ///     Warning details if result was a success, but with a warning.
        /// </summary>
        public string WarningDetails
        {
            get { return _warningDetails; }
        }

        /// <summary>
        ///     Exception if there was a failure.
        /// </summary>
        public Exception Exception
        {
            get
            {
                // Null whenever Succeeded is true, since neither success factory passes an
                // exception.
                return _exception;
            }
        }

        #endregion

        #region Factory Methods

        /// <summary>
        ///     Success document load result.
        /// </summary>
        public static DocumentLoadResult Success
        {
            get
            {
                Contract.Ensures(Contract.Result<DocumentLoadResult>() != null);
                // Each read builds a new instance, so two reads of Success are never
                // reference-equal; compare results by Succeeded, not by identity.
                return new DocumentLoadResult(succeeded: true, warning: null, warningDetails: null, exception: null);
            }
        }

        /// <summary>
        ///     Success document load result with attached warning.
        /// </summary>
        /// <param name="warning">The warning.</param>
        /// <param name="warningDetails">The warning details.</param>
        public static DocumentLoadResult SuccessWithWarning(string warning, string warningDetails)
        {
            // Both texts are required non-null so a caller can show Warning and WarningDetails
            // without null checks whenever Warning is non-null.
            Contract.Requires(warning != null);
            Contract.Requires(warningDetails != null);
            Contract.Ensures(Contract.Result<DocumentLoadResult>() != null);
            // Succeeded is true here as well, so callers must check Warning separately to tell a
            // plain success from one with a warning.
            return new DocumentLoadResult(succeeded: true, warning: warning, warningDetails: warningDetails, exception: null);
        }

        /// <summary>
        ///     Failure document load result.
        /// </summary>
        /// <param name="exception">
        ///     <see cref="Exception"/> which caused the failure.
        /// </param>
        public static DocumentLoadResult Failure(Exception exception)
        {
            // A failure always carries its cause, so a result with Succeeded false always has a
            // non-null Exception.
            Contract.Requires(exception != null);
            Contract.Ensures(Contract.Result<DocumentLoadResult>() != null);

            // Warning fields stay null on failure; a failed load never reports a warning alongside
            // its exception.
            return new DocumentLoadResult(succeeded: false, warning: null, warningDetails: null, exception: exception);
        }

        #endregion

        #region Constructor

        /// <summary>
        ///     Private constructor to prevent external instantiation.
        /// </summary>
        /// <param name="succeeded">
        ///     The load succeeded.
        /// </param>
        /// <param name="warning">
        ///     The load warning.
        /// </param>
        /// <param name="warningDetails">
        ///     The load warning details.
        /// </param>
        /// <param name="exception">
        ///     The load exception.
        /// </param>
        private DocumentLoadResult(bool succeeded, string warning, string warningDetails, Exception exception)
        {
            // Fields are readonly and set only here, and the constructor is reachable only through
            // the three factories, so only three shapes exist: plain success, success with both
            // warning texts, and failure with an exception.
            _succeeded = succeeded;
            _warning = warning;
            _warningDetails = warningDetails;
            _exception = exception;
        }

        #endregion
    }
}
