/*
 * Modes CoiHandler picks from the formula group: realtime, custom-string, otherwise standard.
 */
namespace BelreVo.BralaFen.CoiHook
{
    public enum FormulaMode
    {
        STANDARD = 0,
        CUSTOM_NA,
        REALTIME
    }
}
