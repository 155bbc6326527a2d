/*
 * Three preview states, in which NoPreview is distinct from False.
 */
namespace BelreVo.TaskPane.Lib
{
    public enum DataPreviewType
    {
        True,
        False,
        NoPreview
    }
}
