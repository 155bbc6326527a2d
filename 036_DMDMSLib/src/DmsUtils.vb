Option Compare Text

Friend Module DmsUtils
    ''' <summary>
    ''' The path part of the name is returned through rPath and the file name is the function's
    ''' result.
    ''' </summary>
    Public Function FileNameFromFullName(ByVal vFullName As String, Optional ByRef rPath As String = "") As String
        ' Extract file name or display name from the DMS doc name
        Dim lFileName As String
        Dim lHostNamePart As String
        Dim sp As Integer
    
        ' InStr is 1-based and returns 0 when "//" is absent, so any positive value marks a
        ' URL-style name.
        sp = InStr(1, vFullName, "//")
        If sp > 0 Then
            lHostNamePart = Left$(vFullName, sp + 1)
            Call oDMVBLib.iString.SplitFullURL(vFullName, rPath, lFileName)
            rPath = lHostNamePart & rPath
        Else
            Call DMVBLibB.iString.SplitFileFullName(vFullName, rPath, lFileName)
        End If
        FileNameFromFullName = lFileName
    End Function
End Module
