/*
 * Describes an abstract source of content that exposes a checksum, text, stability and validity,
 * and can report checksum changes through an event whose arguments carry the new checksum string.
 * Subclasses raise that event by calling OnCheckSumChangedHandler and supply every property plus
 * the stability wait, view and disposal operations.
 */
using System;

namespace BelreVo.TaskPane.Panes.OutlookMain.Utilities
{
    public class CheckSumChangedEventArgs : EventArgs
    {
        private readonly string _checkSum;
        public string CheckSum
        {
            get { return _checkSum; }
        }

        public CheckSumChangedEventArgs(string checkSum)
        {
            _checkSum = checkSum;
        }
    }

    public abstract partial class ContentSource
    {
        #region Events

        public event EventHandler<CheckSumChangedEventArgs> CheckSumChangedHandler;
        #endregion

        #region Methods

        protected virtual void OnCheckSumChangedHandler(CheckSumChangedEventArgs e)
        {
            // Copying the delegate to a local first means a handler removed on another thread
            // between the null check and the call cannot cause a NullReferenceException.
            EventHandler<CheckSumChangedEventArgs> handler = CheckSumChangedHandler;
            if (handler != null)
            {
                handler(this, e);
            }
        }
        #endregion

        #region Bound Properties
        public abstract string CheckSum { get; }
        
        public abstract bool Stable { get; }

        public abstract String Text { get; }

        public abstract bool Valid { get; }
        #endregion

        public abstract void AwaitStable(ContentSourceConfirmationFunc stabilityConfirmedFunc);
        public abstract ContentView GetView();
        public abstract void Dispose();
    }
}
