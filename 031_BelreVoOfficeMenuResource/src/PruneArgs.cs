/*
 * Bundles the user being evaluated with an optional office version; the one-argument constructor
 * leaves the version null.
 */
namespace BelreVo.Office.MenuResource
{
    public class PruneArgs
    {
        public UserInfo UserInfo { get; set; }
        public string OfficeVersion { get; set; }

        public PruneArgs(UserInfo userInfo)
        {
            UserInfo = userInfo;
        }

        public PruneArgs(UserInfo userInfo, string officeVersion)
        {
            UserInfo = userInfo;
            OfficeVersion = officeVersion;
        }
    }
}
