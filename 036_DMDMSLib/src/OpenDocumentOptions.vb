''' <summary>
''' Carries the settings for opening a document: read-only defaults to False, and visibility stays
''' Nothing unless the caller gives it.
''' </summary>
Public Class OpenDocumentOptions
    Public Property IsReadOnly As Boolean
    Public Property IsVisible As Boolean?

    Public Sub New(Optional ByVal isReadOnly As Boolean = False, Optional ByVal isVisible As Boolean? = Nothing)
        MyClass.IsReadOnly = isReadOnly
        MyClass.IsVisible = isVisible
    End Sub

End Class
