/*
 * Tells the dispatcher how to turn an invoked action's return value into a result.
 */
namespace BelreVo.Platform.ApplicationInterface.Scripting
{
    internal enum ScriptActionReturnStrategy
    {
        None,
        Void,
        Boolean,
        Result
    }
}
