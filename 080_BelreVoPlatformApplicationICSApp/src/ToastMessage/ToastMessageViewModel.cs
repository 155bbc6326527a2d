/*
 * Holds the display state of one toast notification: its text pieces copied from
 * ToastMessageParameters, a visibility flag and a command that wraps the link action. It keeps the
 * IToastHost it was given and calls that host back whenever Visible is assigned, so the host can
 * drop the toast from its list.
 */
using System;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;

namespace BelreVo.Platform.Application.ICS.Application.ToastMessage
{
    public class ToastMessageViewModel
    {
        #region Fields

        /// <summary>
        /// Set once in the constructor and called back from the Visible setter.
        /// </summary>
        private readonly IToastHost _toastHost;

        /// <summary>
        /// Each public name constant equals the name of the property it sits beside, for code that
        /// refers to these properties by string.
        /// </summary>
        public const string MessageBeforeLinkPropertyName = "MessageBeforeLink";
        private readonly string _messageBeforeLink;

        public const string MessageAfterLinkPropertyName = "MessageAfterLink";
        private readonly string _messageAfterLink;

        public const string MessagePropertyName = "LinkText";
        private readonly string _linkText;

        public const string DetailMessagePropertyName = "DetailMessage";
        private readonly string _detailMessage;

        public const string VisiblePropertyName = "Visible";
        private bool _visible;

        public const string LinkCommandPropertyName = "LinkAction";
        private StrongRelayCommand _linkAction;

        #endregion //Fields

        #region Properties

        public string MessageBeforeLink { get { return _messageBeforeLink; } }
        public string MessageAfterLink { get { return _messageAfterLink; } }
        public string LinkText { get { return _linkText; } }
        public string DetailMessage { get { return _detailMessage; } }
        public bool Visible
        {
            get
            {
                return _visible;
            }
            set
            {
                _visible = value;
                // Every assignment, true or false, is reported to the host.
                // ToastMessageManagerViewModel responds by removing this toast from its collection
                // if it is present.
                if(_toastHost != null)
                {
                    _toastHost.ToastHasHidden(this);
                }
            }
        }

        public StrongRelayCommand LinkAction
        {
            get
            {
                return _linkAction;
            }
            set
            {
                _linkAction = value;
            }
        }

        #endregion //Properties

        #region Constructors

        public ToastMessageViewModel(ToastMessageParameters toastMessageParameters, IToastHost toastHost)
        {
            Contract.Requires(toastMessageParameters != null, "toastMessageParameters != null");
            Contract.Requires(toastHost != null, "toastHost != null");

            // A new toast starts visible; only an outside assignment to Visible changes it.
            _visible = true;
            _messageBeforeLink = toastMessageParameters.MessageBeforeLink;
            _messageAfterLink = toastMessageParameters.MessageAfterLink;
            _linkText = toastMessageParameters.LinkText;
            _detailMessage = toastMessageParameters.DetailMessage;
            _toastHost = toastHost;

            // The action is wrapped once. For toasts built by CreateToastMessageParams it is an
            // empty lambda, so running the command does nothing.
            _linkAction = new StrongRelayCommand(toastMessageParameters.LinkAction);
        }
        #endregion //Constructors
    }
}
