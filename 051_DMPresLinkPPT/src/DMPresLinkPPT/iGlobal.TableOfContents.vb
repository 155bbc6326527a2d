Imports EvtaTra.Utilities

Namespace DMPresLinkPPT
Partial Public Class iGlobal

    ''' <summary>
    ''' Builds (or rebuilds) the active presentation's table of contents slide from the template's
    ''' TOC slide.
    ''' </summary>
    Public Sub GenerateTableOfContents()
        Try
            Call New cTableOfContents().GenerateTableOfContents()
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub
End Class
End Namespace
