' Names a group of shapes on one slide of a presentation; the constructor always starts it with an
' empty ShapeNames collection.
Namespace DMPresLinkPPT
    Partial Friend Class cDMGroup
        Public PresFullName As String
        Public SlideID As Integer
        Public GroupName As String
        Public ShapeNames As DMVBLibB.iCollection

        Public Sub New()
            Class_Initialize_Renamed()

        End Sub

        Private Sub Class_Initialize_Renamed()
            ShapeNames = New DMVBLibB.iCollection
        End Sub
    End Class
End Namespace
