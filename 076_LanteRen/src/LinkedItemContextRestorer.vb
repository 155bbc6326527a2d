' Pauses sidebar polling while a restorer lives: the constructor sends a pause event and Dispose
' sends a resume event, with each subclass's OnDispose run in between. Get the restorer from
' GetLinkedItemRestorer and always dispose it, or polling stays paused.
Option Explicit On
Option Strict On

Imports DMCoiCom
Imports BrataRex
Imports DMDMSLib
Imports EvtaTra
Imports EvtaTra.Utilities

Imports dtc = DMVBLibB.AtlasTimeConstants
Imports dmConst = DMVBLibB.AtlasConstants

Imports BelreVo.Interop.OfficeProgressMeter
Imports BelreVo.Interop.CoiDirector

Imports Word = Microsoft.Office.Interop.Word

Public MustInherit Class LinkedItemContextRestorer
    Implements IDisposable

    Sub New()
        mDOM.DMCoiCom().SubmitGeneralEvent(mDOM.HostApp, "Sidebar.PausePolling", Nothing)
    End Sub

    Protected MustOverride Sub OnDispose()

    ''' <summary>
    ''' Chooses the subclass from the selection type. A floating shape passes its ShapeRange, while
    ''' an inline shape or any other selection passes the selection Range.
    ''' </summary>
    Public Shared Function GetLinkedItemRestorer() As LinkedItemContextRestorer
        With mDOM.HostApp.Selection
            Select Case .Type
                Case Word.WdSelectionType.wdSelectionShape
                    Return New ShapeSelectionRestorer(.ShapeRange)
                Case Word.WdSelectionType.wdSelectionInlineShape
                    Return New InlineShapeSelectionRestorer(.Range)
                Case Else
                    Return New TextRangeSelectionRestorer(.Range)
            End Select
        End With
    End Function

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        ' OnDispose failures are logged and swallowed so the resume event below is still sent.
        Try
            Call OnDispose()
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
        mDOM.DMCoiCom().SubmitGeneralEvent(mDOM.HostApp, "Sidebar.ResumePolling", Nothing)
    End Sub
End Class
