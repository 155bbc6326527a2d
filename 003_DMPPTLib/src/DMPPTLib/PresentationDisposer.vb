' Closes presentations that were opened after it was created. The constructor snapshots the
' FullName of every open presentation. OnDispose queues CloseNewlyMadePresentations on the current
' thread's dispatcher at Background priority, so the closing runs later, once that dispatcher
' processes its queue. It then closes each presentation whose FullName is not in the snapshot.
Imports System.Collections.Generic
Imports EvtaTra
Imports EvtaTra.Utilities
Imports Microsoft.Office.Interop
Imports System.Windows.Threading

Namespace DMPPTLib
Public Class PresentationDisposer
    Inherits DisposableBase
    Private ReadOnly _originalPresentationNames As List(Of String)

    Public Sub New()
        _originalPresentationNames = GetPresentationNames()
    End Sub


    Private Shared Function GetPresentationNames() As List(Of String)
        Try
            Dim result As New List(Of String)
            With HostApp.Presentations
                For i = 1 To .Count
                    Dim currPresentation = .Item(i)
                    result.Add(currPresentation.FullName)
                Next
            End With
            Return result
        Catch ex As Exception
            Logger.LogError(ex)
            Return Nothing
        End Try

    End Function

    Private Sub CloseNewlyMadePresentations()
        Try
            With HostApp.Presentations
                ' Walks downward because each Close removes an item and shifts the indexes above
                ' it; counting upward would skip presentations.
                For i = .Count To 1 Step -1
                    Dim currPresentation = .Item(i)
                    ' Matching is by FullName, so a new presentation that shares a name with an
                    ' original one is left open.
                    If Not _originalPresentationNames.Contains(currPresentation.FullName) Then
                        Try
                            ' Need to wrap in try/catch, as sometimes e.g. an Embedded Excel Sheet
                            ' can throw an error here stating zoom range is invalid
                            currPresentation.Close()
                        Catch ex As Exception
                            Logger.LogError(ex)
                        End Try
                    End If
                Next
            End With
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub


    Protected Overrides Sub OnDispose()
        Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Background,
                                                 New Action(AddressOf CloseNewlyMadePresentations))
    End Sub
End Class
End Namespace
