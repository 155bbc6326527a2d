/*
 * Four value kinds, HIGH, LOW, AVERAGE and CHANGE; inside this namespace the name hides
 * System.ValueType.
 */
namespace BelreVo.Platform.Application.ICS.General.PcmPlugin
{
    public enum ValueType
    {
        HIGH,
        LOW,
        AVERAGE,
        CHANGE
    }
}
