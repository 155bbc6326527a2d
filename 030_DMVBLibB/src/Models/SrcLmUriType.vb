Namespace Models

    ''' <summary>
    ''' Enumeration of types of Source Link URIs which this Library deals with.
    ''' </summary>
    Public Enum SrcLmUriType
        ''' <summary>
        ''' An unassigned SrcLmUriType defaults to this member, its zero value.
        ''' </summary>
        SharePointOnlineUrl
        OtherHttpUrl
        UncFile
        OtherFile
        Other
        Invalid
    End Enum

End Namespace
