' Holds a Loaded flag, admin and user full names, and two iCollection lists, PrimaryTags and
' DetailTags, both created in the constructor so neither is Nothing after New.
Partial Public Class iStdTags
    Public Loaded As Boolean
    Public AdminFullName As String
    Public UserFullName As String
    Public PrimaryTags As iCollection
    Public DetailTags As iCollection
    Private Const gcXMLMain As String = "Main"
    Private Const gcXMLPrimary As String = "Primary"
    Private Const gcXMLDetail As String = "Detail"
    Private Const gcXMLTag As String = "Tag"

    Public Sub New()
        Class_Initialize_Renamed()
    End Sub


    Private Sub Class_Initialize_Renamed()
        PrimaryTags = New iCollection
        DetailTags = New iCollection
    End Sub
End Class
