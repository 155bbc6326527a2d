Partial Public Class iTree

    Public RootNode As iTreeNode
    Public AllNodes As Microsoft.VisualBasic.Collection
    Public RegTopParentKeyFullName As String
    Public RegPrintMe As String
    Public FlatIDBase As String
    Public FlatIDNums As Microsoft.VisualBasic.Collection

    ''' <summary>
    ''' All field setup is left to Class_Initialize_Renamed.
    ''' </summary>
    Public Sub New()
        Class_Initialize_Renamed()
    End Sub


    Private Sub Class_Initialize_Renamed()
        ' Only AllNodes gets a collection here; RootNode, FlatIDNums and the three string fields
        ' stay Nothing until assigned, and Collection items are indexed from 1.
        AllNodes = New Microsoft.VisualBasic.Collection
    End Sub
End Class
