using System;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Application.ToastMessage
{
    // Parameters for toast messages. Uses the factory pattern with a private constructor to force creation using the static methods.
    // If you'd like to use this pattern it's very easy to catch invalid arguments in tests if compiled in debug, but if compiling
    // in release then it would be worthwhile to throw exceptions instead of asserting:
    // http://channel9.msdn.com/Blogs/MVP-Azure-Support-Tips-and-Trics/Contract-Failure-in-RELEASE-Mode
    public class ToastMessageParameters
    {
        #region Fields

        private readonly string _messageBeforeLink;
        private readonly string _linkText;
        private readonly string _messageAfterLink;
        private readonly string _detailMessage;
        private readonly Action _linkAction;

        #endregion //Fields

        #region Properties

        public string MessageBeforeLink { get { return _messageBeforeLink; } }
        public string LinkText { get { return _linkText; } }
        public string MessageAfterLink { get { return _messageAfterLink; } }
        public string DetailMessage { get { return _detailMessage; } }
        public Action LinkAction { get { return _linkAction; } }

        #endregion //Properties

        #region Constructors

        /// <summary>
        /// Use when the toast shows a clickable link; every text argument and the action must be
        /// non-null, empty strings are allowed.
        /// </summary>
        public static ToastMessageParameters CreateToastMessageWithActionParams(string messageBeforeLink, string linkText, string messageAfterLink, Action linkAction, string detailMessage)
        {
            return new ToastMessageParameters(messageBeforeLink, linkText, messageAfterLink, linkAction, detailMessage);
        }

        public static ToastMessageParameters CreateToastMessageParams(string message, string detailMessage)
        {
            // A plain message has no link, so link text and trailing text are empty and the action
            // is a no-op; this keeps LinkAction non-null for the command built from it.
            return new ToastMessageParameters(message, string.Empty, string.Empty, ()=>{ }, detailMessage);
        }

        /// <summary>
        /// Private so instances only come from the two factory methods, which keep the non-null
        /// rules.
        /// </summary>
        private ToastMessageParameters(string messageBeforeLink, string linkText, string messageAfterLink, Action linkAction, string detailMessage)
        {
            // Each argument is required non-null, so consumers can call Equals on the strings and
            // invoke the action without null checks.
            Contract.Requires(messageBeforeLink != null, "messageBeforeLink != null");
            Contract.Requires(linkText != null, "linkText != null");
            Contract.Requires(messageAfterLink != null, "messageAfterLink != null");
            Contract.Requires(linkAction != null, "linkAction != null");
            Contract.Requires(detailMessage != null, "detailMessage != null");

            _messageBeforeLink = messageBeforeLink;
            _linkText = linkText;
            _messageAfterLink = messageAfterLink;
            _detailMessage = detailMessage;
            _linkAction = linkAction;
        }

        #endregion //Constructors
    }
}
