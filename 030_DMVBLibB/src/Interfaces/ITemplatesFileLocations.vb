Namespace Interfaces
    ''' <summary>
    ''' Supplies the local, cache and server paths for Presentation Link templates and their
    ''' metadata, so callers never build these paths themselves and tests can substitute fixed
    ''' values.
    ''' </summary>
    Public Interface ITemplatesFileLocations

#Region "Presentation Link Template Locations"
        ''' <summary>
        ''' The path to the subdirectory holding the LibraElla templates metadata
        ''' XML file and templates.
        ''' 
        ''' In the ElectronFA World, this always points to a LibreApps sub-tenant directory.
        ''' 
        ''' In the legacy, that could be a Z:\ file on a copy of LibreApps sub-tenant's
        ''' HomeDrive S: mapped file addin.
        ''' </summary>
        ReadOnly Property PresLinkLocalTemplatesPath() As String
        ''' <summary>
        ''' If Preslink templates are stored locally, this is path to the LibreApps's
        ''' root, i.e. HomeDrive subfolder, where the web or network version is copied to
        ''' reside as a local copy on the user's machine.
        ''' 
        ''' In the web version, when used to allow caching of the templates metadata XML file and
        ''' the Presentation Link templates, it will likely be a subdirectory of the %LOCALAPPDATA% folder.
        ''' 
        ''' In the legacy version, this is likely to be the subdirectory of the S: map file, i.e. %LOCALAPPDATA\LibraElla.
        ''' </summary>
        ReadOnly Property PresLinkLocalRootPath As String

        ''' <summary>
        ''' The path in the web user's Windows sessions where Add-ins have been assigned
        ''' to store client-side files, settings and assets.
        ''' </summary>
        ReadOnly Property AppDataLocation As String

        ''' <summary>
        ''' The local path in which the (web) instance will cache its LibreApps's repo metadata file information.
        ''' </summary>
        ReadOnly Property PresLinkLocalMetadataPath() As String

#End Region

#Region "Local and Server Root Directories"

        ''' <summary>
        ''' Endpoint for the user's home drive and repo(s) in the ElectronFA service
        ''' PhysFS2 tenancy.
        ''' </summary>
        ReadOnly Property PresLinkServerRootPath() As String

#End Region

        ''' <summary>
        ''' Unlike the read-only properties above, this is a method, and nothing here promises the
        ''' same path on each call; callers should not cache it as if fixed.
        ''' </summary>
        Function UpdatesPresLinkTemplatesPath() As String

        ''' <summary>
        ''' Same contract as the templates path above, but for the metadata location.
        ''' </summary>
        Function UpdatesPresLinkMetadataPath() As String


    End Interface
End Namespace
