Imports System.Diagnostics
Imports EvtaTra.Utilities

Namespace DMPresLinkPPT
    ''' <summary>
    ''' A batch's start and end: while one is alive no other is handed out; its end reports how long
    ''' it was alive.
    ''' </summary>
    Partial Public Class BatchOperation

        Private Sub New()
            _AreWithinBatch = True
            _elapsedTimer = Stopwatch.StartNew()
        End Sub

        Protected Overrides Sub OnDispose()
            _elapsedTimer.Stop()
            _AreWithinBatch = False
            Logger.LogDebug("PresLink batch operation was alive for " & _elapsedTimer.ElapsedMilliseconds & " ms")
        End Sub
    End Class
End Namespace
