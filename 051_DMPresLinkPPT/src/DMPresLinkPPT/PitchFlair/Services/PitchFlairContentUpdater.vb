' Writes a set of input texts into a PowerPoint slide as a single undo step. The target is either
' a duplicate of the current slide or the slide shown in the active window. The undo block opens
' before any slide change and closes in a Finally, so it ends even when duplication or replacement
' throws.
Imports DMPresLinkPPT.PitchFlair.Interfaces
Imports DMPresLinkPPT.Interfaces

Namespace DMPresLinkPPT.PitchFlair.Services
    Public Class PitchFlairContentUpdater
        Implements IPitchFlairContentUpdater

        Private ReadOnly _undoHelper As IUndoHelper

        Public Sub New(ByVal undoHelper As IUndoHelper)
            _undoHelper = undoHelper
        End Sub

        Public Sub UpdateContent(
            ByVal content As IEnumerable(Of Inputs.InputInfo),
            ByVal shouldDuplicateSlide As Boolean) _
            Implements IPitchFlairContentUpdater.UpdateContent

            _undoHelper.BeginUndo()
            Try

            Dim destinationSlide As Microsoft.Office.Interop.PowerPoint.Slide
            destinationSlide = If(shouldDuplicateSlide,
                                Presentation.Utils.DuplicateSlide(mDOM.HostApp),     ' Duplicate the slide
                                CType(mDOM.HostApp.ActiveWindow.View.Slide, Microsoft.Office.Interop.PowerPoint.Slide))                ' Replace the original

            destinationSlide.Select()

            ' The cast needs content to actually be a List; any other enumerable throws an
            ' InvalidCastException here, inside the undo block.
            Presentation.Utils.ReplaceContent(destinationSlide, CType(content, List(Of Inputs.InputInfo)))

            destinationSlide.Application.Activate()

            Finally
            _undoHelper.EndUndo("Generating slide and update content")
            End Try

        End Sub

    End Class
End Namespace
