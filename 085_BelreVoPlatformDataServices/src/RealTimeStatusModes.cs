/*
 * Login states; UserInfo casts the numeric MQ_LOGIN_STATUS onto these, 0 through 3.
 */
namespace BelreVo.Platform.DataServices
{
    public enum RealTimeStatusModes
    {
        InformationUnavailable,
        LoggedIn,
        LoggedOff,
        Scrubbed
    }
}
