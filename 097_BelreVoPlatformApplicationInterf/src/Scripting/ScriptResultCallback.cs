/*
 * Passed to callback-style script actions so they can report their result later.
 */
namespace BelreVo.Platform.ApplicationInterface.Scripting
{
    public delegate void ScriptResultCallback( ScriptResult result );
}
