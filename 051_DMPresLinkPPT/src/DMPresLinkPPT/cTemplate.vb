Option Explicit On

Imports DMVBLibB = DMVBLibB_NET.mVBLibB
Imports DMPPTLib = DMPPTLib_NET.mPPTLib
Namespace DMPresLinkPPT
''' <summary>
''' Template settings read for the add-in. Loaded shows whether they have been read in.
''' </summary>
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

    ''' <summary>
    ''' Both paths are converted with UseUNCs before FileAMoreRecent compares them, so both are
    ''' given in the same form. The result is passed back unchanged.
    ''' </summary>
    Public Function SkipBlankPotGeneration(ByVal vBlankPotFilePath As String, ByVal vPresentationPath As String) As Boolean
        SkipBlankPotGeneration = DMVBLibB.iFile.FileAMoreRecent(DMVBLibB.iFile.UseUNCs(vBlankPotFilePath), DMVBLibB.iFile.UseUNCs(vPresentationPath))
    End Function
End Class
End Namespace
