/*
 * Contract for objects whose display rectangle can be read and set, and which report the unit they
 * use.
 */
namespace EvtaTra.UIControls.VBCompatibleControls
{
    public enum AxisUnit
    {
        Pixel,
        LogicalUnit
    }

    public interface ITrackable
    {
        System.Windows.Rect GetDisplayRect();
        void SetDisplayRect(System.Windows.Rect rect);
        AxisUnit AxisUnitInUse();
    }
}
