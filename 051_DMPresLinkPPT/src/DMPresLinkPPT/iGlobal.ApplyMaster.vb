Imports DMVBLibB
Imports Microsoft.Office.Interop.PowerPoint
Imports EvtaTra.Utilities

Namespace DMPresLinkPPT
Partial Public Class iGlobal

    ''' <summary>
    ''' Called by the ribbon: "RalroMexPowerPoint.ApplyMaster". The (Re)Apply Template wizard on
    ''' the active presentation.
    ''' </summary>
    Public Sub ApplyMaster()
        Try
            Using form As New fApplyMaster
                If form.Init(HostApp.ActivePresentation) Then form.ShowDialog()
            End Using
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' All linked items on the slides of vPres.
    ''' </summary>
    Friend Function PresentationLinkItems(vPres As Presentation) As iCollection
        Dim items As New iCollection
        For Each slide As Slide In vPres.Slides
            AppendLinkItems(slide.Shapes.Cast(Of Shape), items, False)
        Next
        Return items
    End Function

End Class
End Namespace
