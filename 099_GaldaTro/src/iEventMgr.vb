Option Strict On
Option Explicit On

Imports EvtaTra.Utilities

''' <summary>
''' This class exists only to be called within a using block.  It saves the state of HostApp.EnableEvents,
''' then sets it to false on construction and restores the original value on Dispose, so events
''' can be turned off within a using block
''' </summary>
Public Class iEventMgr
    Inherits EvtaTra.DisposableBase

    Private gEvents As Boolean
    Private gActive As Boolean

    ''' <summary>
    ''' If reading or changing EnableEvents fails, gActive stays False, so disposal leaves
    ''' EnableEvents untouched.
    ''' </summary>
    Public Sub New()
        'Must save here and can't call a method as virtual methods cannot be called in constructor (FxCop error)
        Try
            gEvents = mDOM.HostApp.EnableEvents
            mDOM.HostApp.EnableEvents = False
            gActive = True
        Catch ex As Exception
            Logger.LogWarning("Failed to turn off Excel events from iEventMgr", ex)
        End Try
    End Sub

    Protected Overrides Sub OnDispose()
        Try
            ' Errors while restoring are swallowed, so disposal never throws.
            If gActive Then
                'Restore the saved state
                mDOM.HostApp.EnableEvents = gEvents
            End If
        Catch
        End Try
    End Sub
End Class
