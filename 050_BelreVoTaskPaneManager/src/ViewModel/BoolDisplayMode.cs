/*
 * Display choices for a boolean: on/off or yes/no.
 */
namespace BelreVo.TaskPane.Manager.ViewModel
{
    public enum BoolDisplayMode
    {
        OnOffMode,
        YesNoMode
    };
}
