using System;

namespace BelreVo.OiRemote.Windows.Interfaces
{
    /// <summary>
    /// Abstraction of Dispatcher
    /// </summary>
    interface IDispatcher
    {
        /// <summary>
        /// Invoke callback
        /// </summary>
        /// <param name="callback">Action</param>
        /// <remarks>
        /// Consider using TryCatch and IOiRemoteMessenger
        /// </remarks>
        void Invoke(Action callback);
    }
}
