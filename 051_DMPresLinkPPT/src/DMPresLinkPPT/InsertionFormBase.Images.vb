Imports System.IO
Imports BrataRex.InsertFormControls
Imports EvtaTra.Utilities

Namespace DMPresLinkPPT
Partial Public MustInherit Class InsertionFormBase

    Private Shared ReadOnly PictureExtensions As String() = {".png", ".jpg", ".jpeg", ".gif", ".bmp", ".emf", ".wmf", ".tif", ".tiff"}

    ''' <summary>
    ''' Shows the picture file in the image box; its former image is queued for disposal.
    ''' </summary>
    Protected Sub ReplacePicture(vImageBox As InsertImageBox, vFileName As String)
        ImagesToDispose.Add(vImageBox.GetImage())
        LoadNewPicture(vImageBox, vFileName)
    End Sub

    ''' <summary>
    ''' Empties the boxes left without a caption once the current events are done.
    ''' </summary>
    Protected Sub ClearEmptyImageBoxesOnTimer()
        gClearEmptyImageBoxesTimer?.Start()
    End Sub

    Private Sub gClearEmptyImageBoxesTimer_Tick(sender As Object, e As EventArgs) Handles gClearEmptyImageBoxesTimer.Tick
        gClearEmptyImageBoxesTimer.Stop()
        ClearEmptyImageBoxes()
    End Sub

    ''' <summary>
    ''' Adds a PictureInfo for each picture of the folder (an animated GIF is left out), by name.
    ''' </summary>
    Protected Shared Sub PopulateCollectionWithImages(rCollection As Collection, vFolder As String, vCategory As String)
        If String.IsNullOrEmpty(vFolder) OrElse Not Directory.Exists(vFolder) Then Return
        For Each imagePath In Directory.GetFiles(vFolder).OrderBy(Function(f) f, StringComparer.OrdinalIgnoreCase)
            Dim extension = Path.GetExtension(imagePath)
            If Not PictureExtensions.Contains(extension, StringComparer.OrdinalIgnoreCase) Then Continue For
            Try
                If IsGif(imagePath) AndAlso Not IsAStaticImage(imagePath) Then Continue For
                rCollection.Add(New PictureInfo(vFolder, Path.GetFileName(imagePath), vCategory, extension))
            Catch ex As Exception
                Logger.LogWarning($"Error reading picture: {ex.Message}  -  Image filename: {imagePath}")
            End Try
        Next
    End Sub
End Class
End Namespace
