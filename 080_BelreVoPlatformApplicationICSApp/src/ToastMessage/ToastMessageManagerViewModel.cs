using System;
using System.Linq;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Application.ToastMessage
{
    public class ToastMessageManagerViewModel : ViewModelBase, IToastHost
    {
        #region Fields

        private const string ToastMessagesPropertyName = "ToastMessages";
        private readonly ObservableCollectionProperty<ToastMessageViewModel> _toastMessages;

        #endregion //Fields

        #region Properties

        /// <summary>
        /// Collection of the current messages that are being displayed to the user.
        /// </summary>
        public NotifyingReadOnlyObservableCollection<ToastMessageViewModel> ToastMessages
        {
            get
            {
                return _toastMessages.Value;
            }
            set
            {
                // Replaces the whole collection contents rather than the collection instance.
                _toastMessages.Reset(value);
            }
        }

        #endregion //Properties

        #region Constructors

        public ToastMessageManagerViewModel(IServiceProvider services) : base(services)
        {
            _toastMessages = CreateCollection<ToastMessageViewModel>(ToastMessagesPropertyName);
        }

        #endregion //Constructors

        #region IToastHost Members

        /// <summary>
        /// The toast has finished displaying and is ready to be removed from the list.
        /// </summary>
        /// <param name="toast">Toast ready to be removed.</param>
        public void ToastHasHidden(ToastMessageViewModel toast)
        {
            // Removal by index tolerates a toast that was already removed; a second hide call
            // finds -1 and does nothing.
            int index = _toastMessages.IndexOf(toast);
            if(index != -1)
            {
                _toastMessages.RemoveAt(index);
            }
        }

        #endregion //IToastHost Members

        /// <summary>
        /// Adds a toast message if it does not yet exist in the list.
        /// </summary>
        /// <param name="toastMessageParams">Parameters for the toast message.</param>
        public void AddToast(ToastMessageParameters toastMessageParams)
        {
            // Duplicates are judged only by detail message and the text before the link, so two
            // toasts differing only in link text or link action are treated as the same and the
            // second is dropped.
            if(!ToastMessages.Any(msg => { return msg.DetailMessage.Equals(toastMessageParams.DetailMessage) && msg.MessageBeforeLink.Equals(toastMessageParams.MessageBeforeLink); }))
            {
                // The manager passes itself as host so the toast can remove itself from this
                // collection once hidden.
                _toastMessages.Add(new ToastMessageViewModel(toastMessageParams, this));
            }
        }
    }
}
