/*
 * Unit in which a size is given: percentage or pixels.
 */
namespace BelreVo.OiRemote.Common.Enums
{
    public enum Units
    {
        Percentage,
        Pixel
    }
}
