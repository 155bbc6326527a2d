Namespace DMPresLinkPPT.TemplateManagers
Public Interface ITemplateSettings

    ''' <summary>
    ''' Returns the value of the 'TemplatesMirrorServer' registry key.
    ''' This registry key determines whether the template files that are
    ''' stored in %AppData%/DMPresLinkPPT should completely mirror those
    ''' that are located in a dynamic server location - including deletions.
    ''' Sometimes this is not desirable if a user removes some .thmx files
    ''' from the client AppData location, and does not want their local copies
    ''' wiped, even in the event that they are removed from the server. In
    ''' these cases, this registry key is set to zero. In most cases though,
    ''' we want the contents of the two folders to be identical, and the default
    ''' behavior is such that a file that is deleted from the server will also
    ''' be deleted locally.
    ''' </summary>
    Function ShouldMirrorServer() As Boolean

End Interface
End Namespace
