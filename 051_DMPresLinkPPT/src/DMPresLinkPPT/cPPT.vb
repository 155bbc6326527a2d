' Holds PowerPoint Application references declared WithEvents, one per feature. Their handlers
' fire only while a field points to an Application. The PresentationClose handler shown here
' clears the template-cleanup flag. It then asks the presentation layer to close the hidden
' standard-shapes and standard-slides template presentations, unless one of them is the
' presentation now closing. Exceptions are logged, never raised to PowerPoint.
Imports DMInterfaces
Imports DMLinkLib
Imports DMPPTLib
Imports EvtaTra
Imports EvtaTra.Utilities
Imports DMVBLibB
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports System
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports System.Windows.Forms

Namespace DMPresLinkPPT
    Partial Friend Class cPPT

        Dim WithEvents gAutoPresVersPPT As PowerPoint.Application
        Dim WithEvents gStampOnSavePPT As PowerPoint.Application
        Dim WithEvents gHighlightLinksPPT As PowerPoint.Application
        Dim WithEvents gPrintOptionsPPT As PowerPoint.Application
        Dim WithEvents gTemplateCleanupPPT As PowerPoint.Application
        Private Sub gTemplateCleanupPPT_PresentationClose(ByVal vClosingPresentation As PowerPoint.Presentation) _
            Handles gTemplateCleanupPPT.PresentationClose
            Try

                ' While presentation events are suspended, the handler skips everything, including
                ' the flag reset below.
                If (oDMPPTLib.iPres.SuspendEvents) Then Return

                ShouldCleanupPptTemplateFiles = False

                Dim closingPresName As String
                ' The name is read only from a presentation that can still be automated. Otherwise
                ' an empty name is passed, which the helper compares against each template path.
                If Not vClosingPresentation Is Nothing AndAlso
               DMPPTLib.SafePPTCalls.CanAutomateDocument(vClosingPresentation) Then
                    closingPresName = vClosingPresentation.Name
                Else
                    closingPresName = ""
                End If

                Dim standardSlidesFullPath As String =
               dmFileStandardSlidesPOT(Template.FolderPath, False)
                ' Each template is closed only if it is hidden and is not the one already closing,
                ' so a closing template is not closed a second time.
                DMPPTLib.iPres.ClosePresentationIfHiddenAndIsntCurrentlyClosing(
               dmFileStandardShapesPOT(Template.FolderPath, False), closingPresName)
                DMPPTLib.iPres.ClosePresentationIfHiddenAndIsntCurrentlyClosing(
               standardSlidesFullPath, closingPresName)

            Catch ex As Exception
                Logger.LogError(ex)
            End Try

        End Sub

    End Class

End Namespace
