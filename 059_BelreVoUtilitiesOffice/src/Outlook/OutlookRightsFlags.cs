using System;

namespace BelreVo.Utilities.Office.Outlook
{
    /// <summary>
    ///     Defines additional rights a user has in a folder besides the Author role.
    /// </summary>
    [Flags]
    public enum OutlookRightsFlags
    {
        /// <summary>
        /// Value 4 is left out, so the bits jump from Create to EditOwned.
        /// </summary>
        None = 0,
        ReadAny = 1,
        Create = 2,
        EditOwned = 8,
        DeleteOwned = 16,
        EditAny = 32,
        DeleteAny = 64,
        CreateSubFolder = 128,
        FolderOwner = 256,
        FolderContact = 512,
        FolderVisible = 1024
    }
}
