Imports System.IO
Imports BelreVo.Interop.OnlineComponentsAPI
Imports EvtaTra.Utilities
Imports DMVBLibB.Models
Imports DMVBLibB.Export.Tiles

Partial Public Class iSrcLM
    ''' <summary>
    ''' One linked range: its source file, the address as found and as adjusted, the last text and
    ''' value, and the table and chart settings used when it is placed.
    ''' </summary>
    Public LocateResult As Integer
    Public FileType As Integer
    Public FileUID As String
    Public FileName As String
    Public Path As String
    Public Friendly As String
    Public NameConcat As String
    Public DMSheetSlide As String
    Public AddrActual As String
    Public AddrAdjusted As String
    Public LastUpdate As String
    Public Text As String
    Public Value As Object
    Public Instance As Integer
    Public FileDescrip As String
    Public SkipBlanks As Boolean
    Public SkipBlankRows As Boolean
    Public SkipBlankCols As Boolean
    Public PathOfOpenConflictFile As String  'set when this src lm's file has been replaced by an open file
    Public FileUIDOfOpenConflictFile As String  'set when this src lm's file has been replaced by an open file
    Public UpdateWithConflictPath As Boolean
    ''' <summary>
    ''' Several stored names differ from the field names, e.g. Friendly is saved as "LMFriendly",
    ''' Instance as "Inst" and SkipBlanks as "SB". Renaming a constant stops saved documents from
    ''' reading back.
    ''' </summary>
    Private Const gcXMLMain As String = "Main"
    Private Const gcXMLFileType As String = "FileType"
    Private Const gcXMLFileUID As String = "FileUID"
    Private Const gcXMLFileName As String = "FileName"
    Private Const gcXMLPath As String = "Path"
    Private Const gcXMLLandmark As String = "Landmark"
    Private Const gcXMLFriendly As String = "LMFriendly"
    Private Const gcXMLSheetSlide As String = "SheetSlideName"
    Private Const gcXMLAddrActual As String = "Address"
    Private Const gcXMLAddrAdjusted As String = "AddrAdjusted"
    Private Const gcXMLLastUpdate As String = "LastUpdate"
    Private Const gcXMLFileDescrip As String = "FileDesc"
    Private Const gcXMLText As String = "Text"
    Private Const gcXMLValue As String = "Value"
    Private Const gcXMLInstance As String = "Inst"
    Private Const gcXMLSkipBlanks As String = "SB"
    Private Const gcXMLSkipBlankRows As String = "SBR"
    Private Const gcXMLSkipBlankCols As String = "SBC"
    Public DestType As String

    Public SourceData As Object
    Public HeaderRows As Integer
    Public TableRowIndex As Integer
    Public TableColIndex As Integer

    ' Chart Landmark Properties
    Public ChartType As Integer

    ' Chart Alignment Settings
    Public ChartAlignFixedStartRate As Single
    Public ChartAlignPositionRates As List(Of Single)

    Private Const gcXMLDestType As String = "DestType"
    Private Const gcXMLHeaderRows As String = "HeaderRows"
    Private Const gcXMLTableRowIndex As String = "TableRowIndex"
    Private Const gcXMLTableColIndex As String = "TableColIndex"
    Private Const gcXMLChartType As String = "ChartType"

    Private Const gcXMLChartAlignFixedStartRate = "ChartAlignFixedStartRate"
    Private Const gcXMLChartAlignPositionRates = "ChartAlignPositionRates"

    'This is to get around the need to make switch to FileUID, while being able to delay it until 7.2
    Public ReadOnly Property DisplayPath() As String
        Get
            ' When FileUIDToTry is set, its directory part is shown. A split failure returns
            ' Nothing here, where iSrcFile.DisplayPath returns an empty string.
            If Not String.IsNullOrEmpty(FileUIDToTry) Then
                Try
                    Dim dirPath As String
                    Dim name As String = ""
                    iString.SplitFileFullName(FileUIDToTry, dirPath, name)
                    DisplayPath = dirPath
                Catch ex As Exception
                    Logger.LogError(ex, "t:\source\ralromex\Common\DMVBLibB_NET\iSrcLM.vb", 22, "DisplayPath")
                    DisplayPath = Nothing
                End Try
            Else
                DisplayPath = PathToTry()
            End If
        End Get
    End Property

    Public ReadOnly Property UriInfo As SrcLmUriInfo
        Get
            ' Rebuilt from DisplayPath on every read, so it always follows the current FileUID and
            ' path fields.
            Return Models.SrcLmUriInfo.Create(Me.DisplayPath)
        End Get
    End Property

    Public Function IsDmsFile() As Boolean
        ' Uses the same test DisplayPath uses to choose the FileUID branch, so the two always
        ' agree.
        Return Not String.IsNullOrEmpty(FileUIDToTry)
    End Function


    Public Sub New()
        Class_Initialize_Renamed()
    End Sub


    ''' <summary>
    ''' Every failure here is caught and logged, so the caller never gets an exception from
    ''' recording this event.
    ''' </summary>
    Private Sub LogThatFlexLinkingWillBeUsed(flexLinkPath As String)
        ' Officially log that flex linking will be used.
        Try
            Dim productImpl = New iVBLibProduct

            If productImpl Is Nothing Then
                Throw (New Exception("Failed to create iVBLibProduct"))
            End If

            productImpl.LogFlexLinkingEval(flexLinkPath)
        Catch ex As Exception
            Logger.LogError("Error logging flexible linking evaluation", ex, "t:\source\ralromex\Common\DMVBLibB_NET\iSrcLM.vb", 508, "LogThatFlexLinkingWillBeUsed")
        End Try
    End Sub


    ''' <summary>
    ''' The FileUID to open: that of the open file which stood in for this one, when the link is
    ''' to be updated with it; else its own.
    ''' </summary>
    Public ReadOnly Property FileUIDToTry As String
        Get
            If UpdateWithConflictPath AndAlso Not String.IsNullOrEmpty(FileUIDOfOpenConflictFile) Then Return FileUIDOfOpenConflictFile
            Return FileUID
        End Get
    End Property

    ''' <summary>
    ''' The folder to open the source from, chosen as FileUIDToTry is.
    ''' </summary>
    Public Function PathToTry() As String
        If UpdateWithConflictPath AndAlso Not String.IsNullOrEmpty(PathOfOpenConflictFile) Then Return PathOfOpenConflictFile
        Return Path
    End Function

    Private Sub Class_Initialize_Renamed()
        ChartAlignPositionRates = New List(Of Single)
    End Sub
End Class
