' Appends each element of an array, in order, to a WPF item collection, and does nothing when
' either one is Nothing.
Imports BelreVo.Excel
Imports System.Windows.Controls
Module mUIOperation

    Public Sub AddArrayToItemCollection(ByVal vItemCollection As ItemCollection, ByVal vAry() As Object)
        Dim vItem As Object

        If vAry Is Nothing Or vItemCollection Is Nothing Then Exit Sub

        For Each vItem In vAry
            vItemCollection.Add(vItem)
        Next vItem

    End Sub

End Module
