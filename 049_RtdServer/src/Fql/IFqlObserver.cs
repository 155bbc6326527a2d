/*
 * Defines a receiver of FQL query updates for a ticker.
 */
namespace RtdServer.Fql
{
    public interface IFqlObserver
    {
        string Ticker { get; }
        string Query { get; }

        void FqlUpdate(object sender, FqlUpdateEventArgs args);
    }
}
