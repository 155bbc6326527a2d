' Shared base for the modal insert-slides and insert-shapes windows. A shared entry point picks
' the concrete form by InsertFromType and shows it inside a PresentationDisposer scope. Pictures
' are loaded into InsertImageBox controls from an in-memory copy of each file's bitmap. Images
' taken out of boxes are queued in ImagesToDispose and released together when the form closes.
' Shared helpers decide whether a slide or shape thumbnail must be regenerated by comparing file
' times, and usage logging builds one action id per insert window.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Windows.Forms
Imports BrataRex.InsertFormControls
Imports DMPPTLib
Imports EvtaTra.UIControls.VBCompatibleControls
Imports EvtaTra.Utilities
Imports DMUtilities
Imports DMVBLibB.Models
Imports Path = System.IO.Path

Namespace DMPresLinkPPT
Partial Public MustInherit Class InsertionFormBase
	Inherits CompatibleWindow
	
	Protected gOpenedPresFullNames As Collection
	''' <summary>
	''' Images detached from image boxes wait here rather than being disposed on reset; the Closed
	''' handler disposes and empties the list.
	''' </summary>
	Protected ReadOnly ImagesToDispose As New List(Of Drawing.Image)
	Protected gImageBoxes As ImageBoxCollection
	Private WithEvents gClearEmptyImageBoxesTimer As Timer

    Public Sub New(vParentHandle As IntPtr)
        MyBase.New(vParentHandle)
        Try
            gClearEmptyImageBoxesTimer = New Timer
            ' Interval is in milliseconds; the timer is stopped and disposed in the Closed
            ' handler.
            gClearEmptyImageBoxesTimer.Interval = 10
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub
	
    ''' <summary>
    ''' As the form closes, its timer stops and the images queued in ImagesToDispose are released.
    ''' </summary>
    Private Sub InsertionFormBase_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Try
            ' The null-conditional calls cover a constructor that failed before the timer was
            ' assigned, leaving it Nothing.
            gClearEmptyImageBoxesTimer?.Stop()
            gClearEmptyImageBoxesTimer?.Dispose()
            For Each image As Drawing.Image In ImagesToDispose
                image?.Dispose()
            Next
            ' Clearing after disposal leaves the list holding no references to disposed images.
            ImagesToDispose.Clear()
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

	Public Enum InsertFromType
		Slides
		Shapes
	End Enum
	
	''' <summary>
	''' ShowDialog blocks until the form closes, so the PresentationDisposer spans the whole dialog
	''' and is disposed when it returns.
	''' </summary>
	Protected Shared Sub ShowInsertForm(vFormType As InsertFromType, vParentHandle As IntPtr)
		Using PresDisposer = New PresentationDisposer()
			ShowInsertFormImpl(vFormType, vParentHandle)
		End Using
	End Sub

    Private Shared Sub ShowInsertFormImpl(vFormType As InsertFromType, vParentHandle As IntPtr)
        Try
            Dim form As InsertionFormBase
            ' Any value other than Slides, including an undefined one, opens the shapes form.
            If vFormType = InsertFromType.Slides Then
                form = New fInsertSlides(vParentHandle)
            Else
                form = New fInsertShapes(vParentHandle)
            End If
            If form IsNot Nothing Then
                form.ShowDialog()
            End If
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Logs a warning and returns False for an empty name, a missing file, data that fails
    ''' ImageUtilities.IsImageValid, or any exception; returns True once the control has been given
    ''' the image.
    ''' </summary>
    Public Function LoadNewPicture(vPictureControl As InsertImageBox, vFileName As String) As Boolean
        Try
            If String.IsNullOrEmpty(vFileName) Then
                LogImageLoadFailure("No filename specified")
                Return False
            End If
            If Not File.Exists(vFileName) Then
                LogImageLoadFailure("File: '" & vFileName & "' doesn't exist.")
                Return False
            End If

            Dim b As Drawing.Image
            ' The bitmap is copied and the file-backed one is disposed at End Using, so GDI+
            ' releases its lock on the file while the copy stays usable.
            Using storage As New Drawing.Bitmap(vFileName)
                b = New Drawing.Bitmap(storage)
                If b Is Nothing Then
                    LogImageLoadFailure("Image load failure", vFileName)
                    Return False
                End If
                If Not ImageUtilities.IsImageValid(b, vFileName) Then
                    LogImageLoadFailure("GDI error with image data", vFileName)
                    ' The rejected copy never reaches the control, so it is disposed here; on
                    ' success b is handed to the control and not disposed in this method.
                    b.Dispose()
                    Return False
                End If
                vPictureControl.PrepareImageControl(b, vFileName)
            End Using
        Catch ex As Exception
            LogImageLoadFailure($"Error loading picture: {ex.Message}", vFileName)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' For example, ("Image load failure", "a.png") logs "Image load failure  -  Image filename:
    ''' a.png"; with no file name the message is logged unchanged.
    ''' </summary>
    Protected Sub LogImageLoadFailure(vFailureMessage As String, Optional vFileName As String = "")
        If Not String.IsNullOrEmpty(vFileName) Then
            vFailureMessage &= "  -  Image filename: " & vFileName
        End If
        Logger.LogWarning(vFailureMessage)
    End Sub

    Protected Sub LogInsertWindowAction(formType As InsertFromType, localActionId As String, fileInfos As Dictionary(Of String, SrcLmUriInfo))
        Try
            ' For example, Slides with local id "Open" gives
            ' "RalroMexPowerPoint.InsertSlides.Open"; the enum is written by name.
            Dim actionId = $"{"RalroMexPowerPoint"}.Insert{formType}.{localActionId}"
            ' One usage record is logged per property set derived from fileInfos; when there are
            ' none, a single record is logged with no context.
            Dim contextPropertySetList = Utils.UsageActionUtils.GetTemplatingUsageProperties(fileInfos).ToArray()
            If contextPropertySetList Is Nothing OrElse Not contextPropertySetList.Any() Then
                Logger.LogActionIdAsUsage(actionId, Nothing)
            Else
                For Each contextPropertySet In contextPropertySetList
                    Logger.LogActionIdAsUsage(actionId, contextPropertySet)
                Next
            End If
        Catch ex As Exception
            Logger.LogError($"Failed to log Insert {formType} window usage for {localActionId}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' A thumbnail is made only when the category is not an image-folder type and the source
    ''' presentation is newer than the existing image; objects that are neither a PowerPoint Shape
    ''' nor a Slide only log an error.
    ''' </summary>
    Public Shared Sub GenerateThumbIfNecessary(vCategory As String, vImgFolderPath As String, vObject As Object, vSourcePresentationPath As String, vImageFullPath As String)
		Try
			If ShouldGenerateThumbnails(vCategory, vSourcePresentationPath, vImageFullPath) Then
				If TypeOf vObject Is Microsoft.Office.Interop.PowerPoint.Shape Then
					mPPTDLL.MakeShapeThumb(CType(vObject, Microsoft.Office.Interop.PowerPoint.Shape), vImgFolderPath)
				ElseIf TypeOf vObject Is Microsoft.Office.Interop.PowerPoint.Slide Then
					mPPTDLL.MakeSlideThumb(CType(vObject, Microsoft.Office.Interop.PowerPoint.Slide), vImgFolderPath)
				Else
					Logger.LogError("Type of object passed in neither shape nor slide.")
				End If
			End If
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

	Private Shared Function ShouldGenerateThumbnails(vCategory As String, vSourcePresentationPath As String, vImageFullPath As String) As Boolean
		' The category is passed through UnfriendlyFolderName before its folder type is tested,
		' and the file-time check runs only when that test passes.
		Return Not mPPTDLL.IsCategoryImageFolderType(mPPTDLL.UnfriendlyFolderName(vCategory)) AndAlso IsPresentationNewerThanImage(vSourcePresentationPath, vImageFullPath)
	End Function

	''' <summary>
	''' Whether the presentation was written after its image was made (or there is no image yet).
	''' </summary>
	Private Shared Function IsPresentationNewerThanImage(vPresentationPath As String, vImagePath As String) As Boolean
		Return DMVBLibB.iFile.FileAMoreRecent(vPresentationPath, vImagePath)
	End Function

	Private Shared Function IsGif(vPath As String) As Boolean
		Return Path.GetExtension(vPath) = ".gif"
	End Function
	
	Private Shared Function IsAStaticImage(vImagePath As String) As Boolean
		' The file is opened only to count its frames and is released at End Using.
		Using storage As Drawing.Image = Drawing.Image.FromFile(vImagePath)
			Return IsASingleFrameImage(storage)
		End Using
	End Function

	Private Shared Function IsASingleFrameImage(vImage As Drawing.Image) As Boolean
		Try
			' Only the first listed frame dimension is checked; an animated image with several
			' frames gives a count above one and so False.
			Dim DefaultDimensions = New FrameDimension(vImage.FrameDimensionsList.ElementAt(0))
			Return vImage.GetFrameCount(DefaultDimensions) = 1
		Catch
			Logger.LogError(Err.Description)
			Return True 'if we can't get the frame info, then continue.
		End Try
	End Function

    ''' <summary>
    ''' Every box whose text is empty is reset, with its current image queued for disposal when the
    ''' form closes.
    ''' </summary>
    Private Sub ClearEmptyImageBoxes()
        Try
            For Each imageBox As InsertImageBox In gImageBoxes
                If String.IsNullOrEmpty(imageBox.GetText()) Then
                    ResetImageBoxAndMarkForDisposal(imageBox)
                End If
            Next
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    Protected Sub ResetImageBoxAndMarkForDisposal(vImageBox As InsertImageBox)
        Try
            If vImageBox Is Nothing Then Return
            ' The image is queued before Reset so that the reference is kept; a box with no image
            ' adds Nothing, which the Closed handler's null check skips.
            ImagesToDispose.Add(vImageBox.GetImage())
            vImageBox.Reset()
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub
End Class
End Namespace
