Imports System.IO
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports EvtaTra.Utilities
Imports Microsoft.Office.Interop.PowerPoint

Namespace DMPresLinkPPT
''' <summary>
''' The image list (ImgList.xml) beside a deck's slide images: a File node holding the version and
''' the deck's DM date-time (Time), with an Img node (FileName, Title) per image.
''' </summary>
Partial Module mPPTDLL

    ''' <summary>
    ''' The images listed in the image list, file name to title; empty when it can't be read.
    ''' </summary>
    Public Function GetImageNamesFromXmlFile(vXmlFullName As String) As Dictionary(Of String, String)
        Dim names As New Dictionary(Of String, String)
        Try
            If Not File.Exists(vXmlFullName) Then Return names
            For Each img In XDocument.Load(vXmlFullName).Root.Elements(gcXMLImgImg)
                names(CStr(img.Attribute(gcXMLImgFileName))) = If(CStr(img.Attribute(gcXMLImgTitle)), "")
            Next
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
        Return names
    End Function

    ''' <summary>
    ''' The DM date-time the image list was made at; empty when it has none.
    ''' </summary>
    Private Function GetDmDateTimeFromXmlFile(vXmlFullName As String) As String
        Try
            If Not File.Exists(vXmlFullName) Then Return ""
            Return If(CStr(XDocument.Load(vXmlFullName).Root.Attribute(gcXMLImgTime)), "")
        Catch ex As Exception
            Logger.LogError(ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' True when an image of the list is not in the image folder.
    ''' </summary>
    Private Function FilesAreMissing(vImgPath As String, vItemList As List(Of String)) As Boolean
        If vItemList Is Nothing Then Return False
        Return vItemList.Any(Function(name) Not File.Exists(Path.Combine(vImgPath, name)))
    End Function

    ''' <summary>
    ''' Exports an image of each slide of the deck beside the image list and writes the list anew;
    ''' returns the images' file names and the slides' titles.
    ''' </summary>
    Public Function GetSlideNamesAndRemakeXml(vOpenedPres As Presentation, vProgressMax As Integer, ByRef rProgressBar As ProgressBar, vXmlFull As String, vPresDmDateTime As String) As Dictionary(Of String, String)
        Dim names As New Dictionary(Of String, String)
        Dim imgFolder = Path.GetDirectoryName(vXmlFull)
        Directory.CreateDirectory(imgFolder)
        Dim root As New XElement(gcXMLImgFile, New XAttribute(gcVersion, CurrentImageXmlVersion), New XAttribute(gcXMLImgTime, If(vPresDmDateTime, "")))
        For Each slide As Slide In vOpenedPres.Slides
            Dim imageName = dmImgSlidePrefix & slide.SlideID & ".png"
            slide.Export(Path.Combine(imgFolder, imageName), "png", dmSlideThumbWidth, dmSlideThumbHeight)
            Dim title = oDMPPTLib.iSlide.SlideTitle(slide)
            names(imageName) = title
            root.Add(New XElement(gcXMLImgImg, New XAttribute(gcXMLImgFileName, imageName), New XAttribute(gcXMLImgTitle, title)))
            If rProgressBar IsNot Nothing AndAlso rProgressBar.Value < vProgressMax Then rProgressBar.Value += 1
        Next
        Call New XDocument(root).Save(vXmlFull)
        Return names
    End Function

    ''' <summary>
    ''' The one shape selected in the active window.
    ''' </summary>
    Private Function GetSelectedShape(ByRef rShape As Shape, ByRef rErrNote As String) As Boolean
        Dim shapes = DMPPTLib.SafePPTCalls.TryGetSelectedShapeRange(Nothing)
        If shapes Is Nothing OrElse shapes.Count <> 1 Then Return False
        rShape = shapes(1)
        Return True
    End Function

    ''' <summary>
    ''' Gives each paragraph of vShape the bullet of the same paragraph (or the last one) of the
    ''' slide master's shape named vBulletShapeName.
    ''' </summary>
    Private Sub ApplyStandardTemplateBulletShape(vShape As Shape, vBulletShapeName As String, ByRef rErrNote As String)
        Dim bulletShape As Shape = Nothing
        For Each masterShape As Shape In HostApp.ActivePresentation.SlideMaster.Shapes
            If masterShape.Name = vBulletShapeName Then bulletShape = masterShape
        Next
        If bulletShape Is Nothing Then Exit Sub
        Dim bulletCount = bulletShape.TextFrame.TextRange.Paragraphs().Count
        For i = 1 To vShape.TextFrame.TextRange.Paragraphs().Count
            Dim bullet = bulletShape.TextFrame.TextRange.Paragraphs(Math.Min(i, bulletCount), 1).ParagraphFormat.Bullet
            ApplyBullet2(bullet, vShape.TextFrame.TextRange.Paragraphs(i, 1))
        Next
    End Sub

    Private Sub CopyBulletFont(rToFont As Font, vFromFont As Font)
        rToFont.Name = vFromFont.Name
        rToFont.Color.RGB = vFromFont.Color.RGB
    End Sub
End Module
End Namespace
