''' <summary>
''' Holds a path or full file name with its existence and access flags.
''' </summary>
Friend Class cAccessLocation
    Public PathOrFileFullName As String
    Public Exists As Boolean
    Public HasAccess As Boolean
End Class
