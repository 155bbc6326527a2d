/*
 * Immutable message and details pair for sending data errors to the presentation layer through the
 * MVVM Light messenger.
 */
using System.Diagnostics.Contracts;
using GalaSoft.MvvmLight.Messaging;

namespace BelreVo.Platform.Application.ICS.Model
{
    //Message for the presentation layer
    public class DataErrorMessage : MessageBase
    {

        #region Constructors

        /// <summary>
        /// Both values are kept as given and exposed read-only.
        /// </summary>
        public DataErrorMessage(string message, string details)
        {
            Contract.Requires(message != null);
            Contract.Requires(details != null);

            _message = message;
            _details = details;

        }
        #endregion



        #region Interface
        public string Message
        {
            get { return _message; }
        }

        public string Details
        {
            get { return _details; }
        }
        #endregion

        #region Privates
        private readonly string _message;
        private readonly string _details;
        #endregion
    }
}
