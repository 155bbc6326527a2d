namespace BelreVo.Platform.Application.ICS.Core.Interfaces
{
    /// <summary>
    /// Interface for cancellable resource.
    /// </summary>
    public interface ICancellable
    {
        /// <summary>
        /// Cancels the operation or resource this object is holding.
        /// </summary>
        void Cancel();
    }
}
