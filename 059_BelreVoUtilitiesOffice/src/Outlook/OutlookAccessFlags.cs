/*
 * Each value is a distinct power of two, so access rights combine with bitwise OR.
 */
using System;

namespace BelreVo.Utilities.Office.Outlook
{
    [Flags]
    public enum OutlookAccessFlags
    {
        Modify = 1,
        Read = 2,
        Delete = 4,
        CreateHierarchy = 8,
        CreateContents = 16,
        CreateAssociated = 32,
    }
}
