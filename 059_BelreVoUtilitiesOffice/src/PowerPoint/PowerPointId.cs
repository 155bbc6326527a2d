/*
 * Parses a string as an int, returning null instead of throwing when it is not a valid integer.
 */
using System.Runtime.InteropServices;
namespace BelreVo.Utilities.Office.PowerPoint
{
    [ComVisible(false)]
    public static class PowerPointId
    {
        public static int? ParseOrNull(string id)
        {
            if (int.TryParse(id, out var result))
                return result;

            return null;
        }
    }
}
