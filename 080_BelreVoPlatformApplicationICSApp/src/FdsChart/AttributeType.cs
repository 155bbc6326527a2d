
/*
 * Tells whether an attribute belongs to the user or the application.
 */
namespace BelreVo.Platform.Application.ICS.Application.FdsChart
{
    public enum AttributeType
    {
        User,
        Application
    }
}
