/*
 * Turns a DataMode into the short name that is used for an FQL variable, with one fixed name for
 * each handled mode.
 */
namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    /// Extension methods for <see cref="DataMode"/>.
    /// </summary>
    public static class DataModeEnumExtensionMethods
    {
        public static string GetNameForFqlVariable(this DataMode type)
        {
            switch(type)
            {
                case DataMode.ABS_MODE: return "ABS";
                case DataMode.IND_MODE: return "IND";
                case DataMode.REL_MODE: return "REL";
                case DataMode.HID_MODE: return "HID";
                // A value outside the four handled modes throws NotImplementedException instead of
                // getting a name, so any new mode needs its own case here.
                default: throw new System.NotImplementedException();
            }
        }
    }
}
