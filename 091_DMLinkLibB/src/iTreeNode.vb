Partial Public Class iTreeNode

    Public NodeName As String
    Public Text As String
    Public ChildNodes As Microsoft.VisualBasic.Collection
    Public Attributes As Microsoft.VisualBasic.Collection
    Public ParentTreeUID As String
    ''' <summary>
    ''' Private, so it is reachable only inside iTreeNode, and it starts at 0.
    ''' </summary>
    Private gFlatIDNum As Integer

    ''' <summary>
    ''' All field setup is left to Class_Initialize_Renamed.
    ''' </summary>
    Public Sub New()
        Class_Initialize_Renamed()
    End Sub


    Private Sub Class_Initialize_Renamed()
        ' Both collections start empty rather than Nothing, so children and attributes can be
        ' added at once; NodeName, Text and ParentTreeUID stay Nothing.
        ChildNodes = New Microsoft.VisualBasic.Collection
        Attributes = New Microsoft.VisualBasic.Collection
    End Sub
End Class
