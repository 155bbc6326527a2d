' Enumerates two browse sources: SharePoint Online and a local drive.
Namespace BrowseFiles
Public Enum BrowseOption
    SharePointOnline
    LocalDrive
End Enum
End Namespace
