Imports System.IO
Imports EvtaTra.Utilities

Imports Microsoft.Office.Interop.PowerPoint

Namespace DMPresLinkPPT
''' <summary>
''' The Insert Shapes library: the shapes of a category's shape presentations, their images, and
''' placing a chosen one in the active slide.
''' </summary>
Partial Module mPPTDLL

    Private ReadOnly ShapePresentationExtensions As String() = {".pptx", ".ppt", ".pptm", ".potx", ".pot"}

    ''' <summary>
    ''' The image file name of a shape: prefix, slide ID, delimiter, shape ID and extension.
    ''' </summary>
    Public Function ConcatShapeImageName(vSlideID As Integer, vShapeID As Integer, vExtension As String) As String
        Return dmImgShapePrefix & vSlideID & dmImgSlideDelimiter & vShapeID & vExtension
    End Function

    ''' <summary>
    ''' The folder of a presentation's images under the template's images: Shapes or Slides, then
    ''' the category and the presentation's name.
    ''' </summary>
    Public Function ImgFolderByPresFullName(vCategory As String, vPresFullName As String, vShapes As Boolean) As String
        Return Path.Combine(Template.ImagesRootPath, If(vShapes, dmFolderImagesAllShapes, dmFolderImagesSlides),
                            UnfriendlyFolderName(vCategory), Path.GetFileNameWithoutExtension(vPresFullName))
    End Function

    Public Sub MakeShapeThumb(vShape As Shape, vImgFolderPath As String)
        Directory.CreateDirectory(vImgFolderPath)
        Dim imagePath = Path.Combine(vImgFolderPath, ConcatShapeImageName(vShape.Parent.SlideID, vShape.Id, dmInsertShapeImgExt))
        vShape.Export(imagePath, ConvertExtensionToShapeFormat(imagePath))
    End Sub

    Public Sub MakeSlideThumb(vSlide As Slide, vImgFolderPath As String)
        Directory.CreateDirectory(vImgFolderPath)
        vSlide.Export(Path.Combine(vImgFolderPath, dmImgSlidePrefix & vSlide.SlideID & dmInsertSlideImgExt), "png", dmSlideThumbWidth, dmSlideThumbHeight)
    End Sub

    ''' <summary>
    ''' The shapes of the category's shape presentations, slide by slide; a presentation not yet
    ''' open is opened without a window (the Insert Shapes form's PresentationDisposer closes it).
    ''' </summary>
    Public Function CategoryShapes(vCategory As String) As Collection
        Dim shapes As New Collection
        Dim categoryFolder = Path.Combine(FolderCategories(), UnfriendlyFolderName(vCategory))
        If Not Directory.Exists(categoryFolder) Then Return shapes
        For Each presFullName In Directory.GetFiles(categoryFolder).OrderBy(Function(f) f, StringComparer.OrdinalIgnoreCase)
            If Not ShapePresentationExtensions.Contains(Path.GetExtension(presFullName), StringComparer.OrdinalIgnoreCase) Then Continue For
            Try
                Dim pres = If(DMPPTLib.iPres.OpenedPresByFullName(presFullName),
                              HostApp.Presentations.Open(presFullName, Microsoft.Office.Core.MsoTriState.msoTrue, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse))
                Dim imageFolder = ImgFolderByPresFullName(vCategory, presFullName, True)
                For Each slide As Slide In pres.Slides
                    For Each shape As Shape In slide.Shapes
                        shapes.Add(New cShapeInfo(presFullName, vCategory, shape, imageFolder))
                    Next
                Next
            Catch ex As Exception
                Logger.LogError("Failed to read the shapes of " & presFullName, ex)
            End Try
        Next
        Return shapes
    End Function

    Public Function CopyCollection(vCollection As Collection) As Collection
        Dim copy As New Collection
        If vCollection Is Nothing Then Return copy
        For Each item In vCollection
            copy.Add(item)
        Next
        Return copy
    End Function

    Public Function SortGraphicsByTitle(vGraphics As Collection) As Collection
        Dim sorted As New Collection
        For Each item In vGraphics.Cast(Of GraphicsInfo).OrderBy(Function(g) g.Title, StringComparer.CurrentCultureIgnoreCase)
            sorted.Add(item)
        Next
        Return sorted
    End Function

    ''' <summary>
    ''' The graphics whose title holds the search text, ignoring case; all of them for no text.
    ''' </summary>
    Public Function FilterGraphicsByTitle(vGraphics As Collection, vSearchText As String) As Collection
        If String.IsNullOrWhiteSpace(vSearchText) Then Return CopyCollection(vGraphics)
        Dim found As New Collection
        For Each item As GraphicsInfo In vGraphics
            If If(item.Title, "").IndexOf(vSearchText.Trim(), StringComparison.CurrentCultureIgnoreCase) >= 0 Then found.Add(item)
        Next
        Return found
    End Function

    ''' <summary>
    ''' A caption without the line breaks, tabs and other control characters a shape name can hold.
    ''' </summary>
    Public Function ReplaceBadChars(vText As String) As String
        Return DMVBLibB.iString.ReplaceControlCharacters(If(vText, ""), " ")
    End Function

    ''' <summary>
    ''' Copies the graphic and pastes it into the slide shown in the active presentation.
    ''' </summary>
    Public Function InsertGraphicInActiveSlide(vGraphic As GraphicsInfo) As ShapeRange
        Dim slide = DMPPTLib.iPres.ActiveSlide(HostApp.ActivePresentation)
        If slide Is Nothing Then Return Nothing
        vGraphic.Copy()
        Return slide.Shapes.Paste()
    End Function
End Module
End Namespace

Namespace DMPresLinkPPT
Partial Module mPL
    ''' <summary>
    ''' Whether the Insert Shapes and Insert Slides image boxes show a larger preview on hover
    ''' (SetHoverPreviews writes it); on until turned off.
    ''' </summary>
    Public Function HoverPreviews() As Boolean
        Return BoolSetting(mConst.dmRegEnableHoverPreviews, True)
    End Function
End Module
End Namespace
