/*
 * Declares the callback signature for events that carry an AddinsEventArgs.
 */
namespace ZalleVia
{
    public delegate void AddinsEventHandler(AddinsEventArgs addinsArg);
}
