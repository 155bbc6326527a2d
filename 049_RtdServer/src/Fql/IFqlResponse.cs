/*
 * An FQL result, or a flag marking an NA result.
 */
namespace RtdServer.Fql
{
    public interface IFqlResponse
    {
        bool IsNa { get; }
        object Result { get; }
    }
}
