' Holds a Loaded flag and a private Collection that construction creates, so it is never Nothing.
Partial Public Class iStdPosns
    Public Loaded As Boolean
    Private gCollection As Collection
    Private Const gcXMLMain As String = "Main"
    Private Const gcXMLItem As String = "Item"

    Public Sub New()
        Class_Initialize_Renamed()
    End Sub


    Private Sub Class_Initialize_Renamed()
        gCollection = New Collection
    End Sub
End Class
