' Holds one template's name, slide lists, lock state and table-of-contents options. Its file paths
' are derived from the local templates folder plus Name, so Name must be set before any path
' property is read. LoadSettingsXML fills the option fields from an XML settings file, converting
' each element through ReadSetting.
Option Explicit On

Namespace DMPresLinkPPT
Friend Class cTemplate
    Public Loaded As Boolean                             'has been read in
    Public Name As String
    Public ShapeListStdShapes As Array                  'list of standard PPT shapes
    Public ShapeListStdSlides As Array                  'List of standard slide types
    Public ShapeListXLCs As Object                      'List of XL Charts
    Public SlideList As List(Of String)
    Public SlideIDs As List(Of Integer)
    Public TOCIdx As Integer     'Index of the TOC Slide in the blank pot
    Private StdColorsCol As IEnumerable(Of String())
    Public Locked As Boolean
    Public TOCTitlesToo As Boolean
    Public TOCAutoSubtitles As Boolean
    Public TOCSubSecAutoSubtitles As Boolean
    Public TOCStyleOne As Integer
    Public TOCStyleTwo As Integer
    Public NumberContentSlidesOnly As Boolean

    Private Const gcXMLMain As String = "TemplateSettings"
    Private Const gcXMLTemplateIsLocked As String = "LK"
    Private Const gcXMLNameWhenDidLock As String = "NL"
    Private Const gcXMLTOCTitlesToo As String = "TOCTitlesToo"
    Private Const gcXMLTOCSubtitles As String = "TOCAutoSubtitles"
    Private Const gcXMLTOCSubSecSubtitles As String = "TOCSubSecAutoSubtitles"
    Private Const gcXMLTOCStyleOne As String = "TOCStyleOne"
    Private Const gcXMLTOCStyleTwo As String = "TOCStyleTwo"
    Private Const gcXMLNumberContentSlidesOnly As String = "NumberContentSlidesOnly"

    Public Function SkipBlankPotGeneration(ByVal vBlankPotFilePath As String, ByVal vPresentationPath As String) As Boolean
        ' Returns FileAMoreRecent's answer for the blank-pot file against the presentation, with
        ' both paths passed through UseUNCs first.
        SkipBlankPotGeneration = DMVBLibB.iFile.FileAMoreRecent(DMVBLibB.iFile.UseUNCs(vBlankPotFilePath), DMVBLibB.iFile.UseUNCs(vPresentationPath))
    End Function
    ''' <summary>
    ''' The template's folder under the local templates folder.
    ''' </summary>
    Public ReadOnly Property FolderPath As String
        Get
            Return IO.Path.Combine(oDMVBLib.iFileLocations.PresLinkLocalTemplatesPath, Name)
        End Get
    End Property

    Public ReadOnly Property SlidesPOTFullName As String
        Get
            Return mConst.dmFileStandardSlidesPOT(FolderPath)
        End Get
    End Property

    Public ReadOnly Property ShapesPOTFullName As String
        Get
            Return mConst.dmFileStandardShapesPOT(FolderPath)
        End Get
    End Property

    Public ReadOnly Property BlankPOTFullName As String
        Get
            ' Path.Combine returns the second part unchanged when DmFileBlankPot already gives an
            ' absolute path.
            Return IO.Path.Combine(FolderPath, mConst.DmFileBlankPot(FolderPath))
        End Get
    End Property

    Public ReadOnly Property ImagesRootPath As String
        Get
            Return IO.Path.Combine(FolderPath, mConst.dmFolderImages)
        End Get
    End Property

    ''' <summary>
    ''' Reads the lock and table-of-contents settings from the template's settings file; a value
    ''' the file lacks keeps its present setting.
    ''' </summary>
    Public Sub LoadSettingsXML()
        Dim settingsFullName = IO.Path.Combine(FolderPath, mConst.dmFileSettings)
        ' A missing file leaves every field, including Loaded, unchanged.
        If Not IO.File.Exists(settingsFullName) Then Exit Sub
        Dim main = Xml.Linq.XDocument.Load(settingsFullName).Root
        ' When the root is not TemplateSettings, the file is loaded again and the first descendant
        ' with that name is used. For example, Config wrapping TemplateSettings still works.
        If main Is Nothing OrElse main.Name.LocalName <> gcXMLMain Then main = Xml.Linq.XDocument.Load(settingsFullName).Descendants(gcXMLMain).FirstOrDefault()
        If main Is Nothing Then Exit Sub
        Locked = ReadSetting(main, gcXMLTemplateIsLocked, Locked)
        TOCTitlesToo = ReadSetting(main, gcXMLTOCTitlesToo, TOCTitlesToo)
        TOCAutoSubtitles = ReadSetting(main, gcXMLTOCSubtitles, TOCAutoSubtitles)
        TOCSubSecAutoSubtitles = ReadSetting(main, gcXMLTOCSubSecSubtitles, TOCSubSecAutoSubtitles)
        TOCStyleOne = ReadSetting(main, gcXMLTOCStyleOne, TOCStyleOne)
        TOCStyleTwo = ReadSetting(main, gcXMLTOCStyleTwo, TOCStyleTwo)
        NumberContentSlidesOnly = ReadSetting(main, gcXMLNumberContentSlidesOnly, NumberContentSlidesOnly)
        ' Loaded is set only when a settings element was found, even if none of its values were
        ' present.
        Loaded = True
    End Sub

    Private Shared Function ReadSetting(Of T)(main As Xml.Linq.XElement, name As String, current As T) As T
        Dim element = main.Element(name)
        ' A missing or empty element keeps the current value. Otherwise the text is converted with
        ' the invariant culture, so "True" becomes a Boolean and "2" an Integer. Text that cannot
        ' convert throws an exception out of LoadSettingsXML.
        If element Is Nothing OrElse element.Value = "" Then Return current
        Return CType(Convert.ChangeType(element.Value, GetType(T), Globalization.CultureInfo.InvariantCulture), T)
    End Function
End Class
End Namespace
