' Holds a file's creation, last-write and last-access times, set once through the constructor, as
' FileInfoAbstractions.TryGetFileTime does. No property has a setter, so the values never change
' after construction.
Namespace Models
Public Class FileDateTimeInfo
    Private _CreationTime As DateTime

    Public ReadOnly Property CreationTime As DateTime
        Get
            Return _CreationTime
        End Get
    End Property
    Private _LastWriteTime As DateTime

    Public ReadOnly Property LastWriteTime As DateTime
        Get
            Return _LastWriteTime
        End Get
    End Property
    Private _LastAccessTime As DateTime

    Public ReadOnly Property LastAccessTime As DateTime
        Get
            Return _LastAccessTime
        End Get
    End Property
    Public Sub New(creationTime As DateTime, lastWriteTime As DateTime, lastAccessTime As DateTime)
        _CreationTime = creationTime
        _LastWriteTime = lastWriteTime
        _LastAccessTime = lastAccessTime
    End Sub
End Class
End Namespace
