/*
 * Names which side holds focus. Undefined is the default zero value.
 */
namespace BelreVo.TaskPane.Lib
{
    public enum FocusHolder
    {
        Undefined,
        TaskPane,
        HostApp
    }

}
