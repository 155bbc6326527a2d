''' <summary>
''' Declares no members.
''' </summary>
Public Class iGUID

    ''' <summary>
    ''' A new GUID in registry form, "{xxxxxxxx-xxxx-xxxx-xxxx-xxxxxxxxxxxx}".
    ''' </summary>
    Public Shared Function Gen() As String
        Return Guid.NewGuid().ToString("B").ToUpperInvariant()
    End Function
End Class
