''' <summary>
''' Each property returns a fixed message number. The quoted text beside each number is the message
''' that number identifies.
''' </summary>
Public Class iVBLibConst2

    ' The library's constants that the add-ins read from here (mConst).
    Public Const dmLocateFoundWrongPath As Integer = mConst.dmLocateFoundWrongPath
    Public Const dmLocateSrcAppNA As Integer = mConst.dmLocateSrcAppNA
    Public Const dmSrcAppTypeXL As Integer = mConst.dmSrcAppTypeXL
    Public Const dmSrcAppTypePPTOpen As Integer = mConst.dmSrcAppTypePPTOpen
    Public Const dmSrcFileTypeUnchanged As Integer = mConst.dmSrcFileTypeUnchanged
    Public Const dmSrcFileTypeXLRanges As Integer = mConst.dmSrcFileTypeXLRanges
    Public Const dmSrcFileTypeXLCharts As Integer = mConst.dmSrcFileTypeXLCharts
    Public Const dmSrcFileTypePPTOpen As Integer = mConst.dmSrcFileTypePPTOpen
    Public Const dmDestEmbWord As Integer = mConst.dmDestEmbWord
    Public Const dmLocateOK As Integer = mConst.dmLocateOK
    Public Const dmLocateOKButOldVers As Integer = mConst.dmLocateOKButOldVers
    Public Const dmLocateLandmarkNA As Integer = mConst.dmLocateLandmarkNA
    Public Const dmLocateReadOnly As Integer = mConst.dmLocateReadOnly
    Public Const dmLocateOnHiddenWks As Integer = mConst.dmLocateOnHiddenWks
    Public Const dmLocateSingleCellSel As Integer = mConst.dmLocateSingleCellSel
    Public Const dmSrcFileTypeXLGroups As Integer = mConst.dmSrcFileTypeXLGroups
    Public Const dmDestDMShape As Integer = mConst.dmDestDMShape
    Public Const dmDestEmbXLS As Integer = mConst.dmDestEmbXLS
    Public Const dmDestEmbXLC As Integer = mConst.dmDestEmbXLC
    Public Const dmDestMSGraph As Integer = mConst.dmDestMSGraph
    Public Const dmDestText As Integer = mConst.dmDestText
    Public Const dmDestPowerPointTable As Integer = mConst.dmDestPowerPointTable
    Public Const dmLocateNoPres As Integer = mConst.dmLocateNoPres
    Public Const dmLocateNoLinks As Integer = mConst.dmLocateNoLinks
    Public Const dmLocateFileNA As Integer = mConst.dmLocateFileNA
    Public Const dmLocateUnknownError As Integer = mConst.dmLocateUnknownError
    Public Const dmLocateXLClosed As Integer = mConst.dmLocateXLClosed
    Public Const dmLocateNoDMSWriteAccess As Integer = mConst.dmLocateNoDMSWriteAccess
    Public Const dmSrcFileTypePPTStd As Integer = mConst.dmSrcFileTypePPTStd
    Public Const dmSrcFileTypeHTML As Integer = mConst.dmSrcFileTypeHTML
    Public Const dmWarningSelectingLinkedTextInPowerPointTable As String = mConst.dmWarningSelectingLinkedTextInPowerPointTable
    Public Const dmWarningExportingCellAsTextToPowerPointTable As String = mConst.dmWarningExportingCellAsTextToPowerPointTable

Public ReadOnly Property dmColorUnchanged() As Integer
        Get
            Return mConst.dmColorUnchanged
        End Get
    End Property

#Region "Locate"
    Public ReadOnly Property dmLocateInvalidVersionPowerPointTable() As Integer
        Get
            Return 75 '"Locate only supports table link version 5.0 or later in PowerPoint."
        End Get
    End Property

    Public ReadOnly Property dmLocateInvalidExportIntoLinkedPowerPointTable() As Integer
        Get
            Return 76 '"Exporting native cells into a PowerPoint table is only supported in table format."
        End Get
    End Property

    Public ReadOnly Property dmLocateInvalidExportAsTextIntoMultipleCells() As Integer
        Get
            Return 77 '"Exporting As Text into multiple cells is recommended only when Transpose is selected within the Export To dialog box."
        End Get
    End Property

    Public ReadOnly Property dmLocateInvalidExportAsTextIntoLinkedPowerPointTable() As Integer
        Get
            Return 78 '"Exporting As Text into a PowerPoint table is only supported in table format when exporting into a cell range and a single cell is selected."
        End Get
    End Property

    Public ReadOnly Property dmLocateXLCopyFailedNew2016ChartAsChartSheet() As Integer
        Get
            Return 79 '"After exporting to Excel you will need to paste the chart sheet. Use CTRL+C, then CTRL+ALT+V.  In the Paste Special dialog, select Paste."
        End Get
    End Property

    ''' <summary>
    ''' The numbers are not in declaration order: 74 comes after 79 here. Check the whole region
    ''' before choosing a new number so it stays unique.
    ''' </summary>
    Public ReadOnly Property dmLocateGroupedChartSel() As Integer
        Get
            Return 74 '"Select a grouped chart and click Locate Data in Model button to use this button."
        End Get
    End Property

    Public ReadOnly Property dmLocateSingleRowSel() As Integer
        Get
            Return 80 '"Please select only one row before clicking on Update OFD."
        End Get
    End Property

    ''' <summary>
    ''' Field-backed and literal properties behave the same way. Neither has a setter, so each value
    ''' is fixed once the instance exists.
    ''' </summary>
    Private _dmLocateNoGroupSel As Integer = 85
    Public ReadOnly Property dmLocateNoGroupSel() As Integer
        Get
            Return _dmLocateNoGroupSel '"No group selected."
        End Get
    End Property

    'Localization for Multi-Locate
    Private _dmLocateRequestTimeout As Integer = 81
    Public ReadOnly Property dmLocateRequestTimeout() As Integer
        Get
            Return _dmLocateRequestTimeout '"Your request timed out. Please try again."
        End Get
    End Property

    Private _dmLocateDataServiceRequestFailed As Integer = 82
    Public ReadOnly Property dmLocateDataServiceRequestFailed() As Integer
        Get
            Return _dmLocateDataServiceRequestFailed '"Data Service request failed. Please try again."
        End Get
    End Property


    'Constants for Lima
    Private _dmLimaAuthenticationFailed As Integer = 84
    Public ReadOnly Property dmLimaAuthenticationFailed() As Integer
        Get
            Return _dmLimaAuthenticationFailed  '"Failed to authenticate user for current LiMa"
        End Get
    End Property
#End Region

    ''' <summary>
    ''' What a locate result (a dmLocate code) tells the user, as the Excel, PowerPoint and Word
    ''' add-ins show it (their mPL.LocateResultMsg); with vShowName the message that the source
    ''' could not be located names its file (vFileName). The callers add the full stop.
    ''' </summary>
    Public Shared Function LocateResultMsg(vResult As Integer, Optional vShowName As Boolean = False, Optional vFileName As String = "") As String
        Select Case vResult
            Case mConst.dmLocateOK : Return "The source was found"
            Case mConst.dmLocateXLMultiWnds : Return "More than one Excel is running. Close the others and try again"
            Case mConst.dmLocateXLHiddenWnds : Return "A hidden Excel is running. Close it and try again"
            Case mConst.dmLocateNoRangeSel : Return "No range is selected"
            Case mConst.dmLocateNoGroupSel : Return "No group selected"
            Case mConst.dmLocateRequestTimeout : Return "Your request timed out. Please try again"
            Case mConst.dmLocateDataServiceRequestFailed : Return "Data Service request failed. Please try again"
            Case Else
                If vShowName AndAlso vFileName <> "" Then Return "The source " & vFileName & " could not be located (" & vResult & ")"
                Return "The source could not be located (" & vResult & ")"
        End Select
    End Function

End Class
