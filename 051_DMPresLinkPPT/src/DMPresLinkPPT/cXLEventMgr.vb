Imports EvtaTra

Namespace DMPresLinkPPT
Partial Public Class cXLEventMgr
    Inherits EvtaTra.DisposableBase

    Dim gEvents As Boolean   'Global, can be used to skip all events during macros
    Dim gActive As Boolean   'Global, can be used to know if in a macro or not
    Dim gApp                 ' As Excel.Application
    Dim gRoutineName As String 'Global, can be used to trace

    Private haveReleasedAppRef As Boolean

#Region "Private Methods"

    ''' <summary>
    ''' A failure in Restore is logged and not rethrown, so disposal always completes.
    ''' </summary>
    Protected Overrides Sub OnDispose()
        Try
            Restore()
        Catch ex As Exception
            Utilities.Logger.LogError(ex.Message)
        End Try
    End Sub


#End Region

End Class
End Namespace
