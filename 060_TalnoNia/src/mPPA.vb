Option Strict Off
Option Explicit On

Imports EvtaTra.Utilities

''' <summary>
''' The PowerPoint that ranges, charts and CSV text are sent to.
''' </summary>
Module mPPA

    ''' <summary>
    ''' The running PowerPoint, or Nothing when none is open.
    ''' </summary>
    Public Function GetOpenPPT() As Object
        Try
            Return GetObject(, "PowerPoint.Application")
        Catch ex As Exception
            Logger.LogWarning("PowerPoint is not running: " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' PowerPoint can take a send when it runs and has an open presentation with a slide.
    ''' </summary>
    Public Function CanSendToPPT(ppt As Object) As Boolean
        Try
            If ppt Is Nothing Then Return False
            If ppt.Presentations.Count = 0 Then Return False
            Return ppt.ActivePresentation.Slides.Count > 0
        Catch ex As Exception
            Logger.LogWarning(ex.ToString)
            Return False
        End Try
    End Function

End Module
