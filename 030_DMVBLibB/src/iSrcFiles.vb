' Keeps a Loaded flag, the names and file IDs of the active workbook and presentation, and a
' private Collection that the constructor creates, so it is never Nothing after New.
Option Explicit On

Imports EvtaTra.Utilities

Partial Public Class iSrcFiles
    Public Loaded As Boolean
    Private gCollection As Collection
    Public ActiveWkbName As String
    Public ActivePresName As String
    Public ActiveWkbFileID As String
    Public ActivePresFileID As String

    Private Const gcXMLMain As String = "Main"
    Private Const gcXMLItem As String = "Item"

    Public Sub New()
        Class_Initialize_Renamed()
    End Sub


    Private Sub Class_Initialize_Renamed()
        gCollection = New Collection
    End Sub
End Class
