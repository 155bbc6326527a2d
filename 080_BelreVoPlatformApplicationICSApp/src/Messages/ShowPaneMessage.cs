/*
 * Asks for the pane with the given id to be shown; the id must not be null.
 */
using System.Diagnostics.Contracts;
using GalaSoft.MvvmLight.Messaging;

namespace BelreVo.Platform.Application.ICS.Application.Messages
{
    public class ShowPaneMessage : MessageBase
    {
        private readonly string _paneId;
        public string PaneId { get { return _paneId; } }

        public ShowPaneMessage(string paneId)
        {
            Contract.Requires(paneId != null);
            _paneId = paneId;
        }
    }
}
