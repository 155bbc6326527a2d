Imports EvtaTra.LanguageExtensions

Namespace DMPresLinkPPT
Partial Public Class fPPTPickTag

    ''' <summary>
    ''' The first names to pick from (item data 1, 2, ...), the last names that go with each, and
    ''' the name shown first.
    ''' </summary>
    Public Sub Init(ByVal vPrimaries As List(Of String), ByVal vCulledDetails As List(Of List(Of String)), ByVal vName As String)
        Cancelled = True
        gCulledDetailList = vCulledDetails
        QAcmbPrimary.Clear()
        For Each vPrimary In vPrimaries
            QAcmbPrimary.Add(vPrimary)
        Next
        QAtxtName.Text = vName
    End Sub

    ''' <summary>
    ''' The name is the first name and the last name joined by a space.
    ''' </summary>
    Private Sub UpdateName() Handles QAcmbDetails.SelectionChanged
        Dim vDetails As String = If(QAcmbDetails.SelectedItem IsNot Nothing, CStr(QAcmbDetails.SelectedItem), QAcmbDetails.Text)
        Dim vPrimary As String = If(QAcmbPrimary.SelectedItem IsNot Nothing, CStr(QAcmbPrimary.SelectedItem), QAcmbPrimary.Text)
        QAtxtName.Text = Trim(vPrimary & " " & vDetails)
    End Sub
End Class
End Namespace
