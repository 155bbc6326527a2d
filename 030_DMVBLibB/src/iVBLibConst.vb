' Gathers fixed strings for the library's products: vendor and product code names, file-dialog
' filters, the registry root and user-facing error and confirmation messages. Most members are
' instance functions or properties, so callers need an iVBLibConst object. A few message builders
' are Shared and take flags that choose the application and the direction inside the text.
' MSGraphRet is a nested field-only holder for returning several values at once.
Imports System.Diagnostics.CodeAnalysis
Imports C = DMVBLibB.iVBLibConst

<ExcludeFromCodeCoverage()> Public Class iVBLibConst


    '************************************
    '*** iGlobalConsts Equivalent Code ***
    '************************************

    Public Const dmProductVersion As String = "2013.1"
    ''' <summary>
    ''' The build number is kept as a string, like the product version above it.
    ''' </summary>
    Public Const dmProductBuild As String = "1"
    Public Const dmSelection As String = "Active Selection"
    ''' <summary>
    ''' Mirrors the value held in mConst, so both stay identical.
    ''' </summary>
    Public Const dmOfficeAppPPT As String = mConst.dmOfficeAppPPT

    'Start mConst Support
    Public Function dmBelreVo() As String
        ' Returns the fixed vendor name string by assigning it to the function name.
        dmBelreVo = "Contoso"
    End Function
    Public Function dmCompanyCoreURL() As String
        Dim strAns As String
        ' Host name only, without scheme, while dmCompanyURL adds the scheme and a trailing slash.
        strAns = "www.contoso.example"
        dmCompanyCoreURL = strAns
    End Function
    Public Function dmCompanyURL() As String
        Dim strAns As String
        strAns = "http://www.contoso.example/"
        dmCompanyURL = strAns
    End Function
    Public Function dmProductNamesFastTrackXL() As String
        Dim strAns As String
        strAns = "FastTrack"
        dmProductNamesFastTrackXL = strAns

    End Function
    Public Function dmProductCodeNamesCommon() As String
        Dim strAns As String
        strAns = "Common"
        dmProductCodeNamesCommon = strAns
    End Function
    Public Function dmProductCodeNamesPresLink() As String
        Dim strAns As String
        strAns = "PresLink"
        dmProductCodeNamesPresLink = strAns
    End Function
    ''' <summary>
    ''' The PPT, Word and XL variants all return the same string as dmProductCodeNamesPresLink, so
    ''' the host cannot be told apart from the result.
    ''' </summary>
    Public Function dmProductCodeNamesPresLinkPPT() As String
        Dim strAns As String
        strAns = "PresLink"
        dmProductCodeNamesPresLinkPPT = strAns
    End Function
    Public Function dmProductCodeNamesPresLinkWord() As String
        Dim strAns As String
        strAns = "PresLink"
        dmProductCodeNamesPresLinkWord = strAns
    End Function
    Public Function dmProductCodeNamesPresLinkXL() As String
        Dim strAns As String
        strAns = "PresLink"
        dmProductCodeNamesPresLinkXL = strAns
    End Function
    Public Function dmProductCodeNamesXLink() As String
        Dim strAns As String
        ' The returned code name differs from the function's own name.
        strAns = "SourceDocumentManager"
        dmProductCodeNamesXLink = strAns
    End Function
    Public Function dmProductCodeNamesAutoColor() As String
        dmProductCodeNamesAutoColor = "AutoColor"
    End Function
    Public Function dmProductCodeNamesReSlideAI() As String
        dmProductCodeNamesReSlideAI = "ReSlideAI"
    End Function
    Public Function dmMultipleOfficeVersionsOpen() As String
        dmMultipleOfficeVersionsOpen = "This linking operation cannot be completed because more than one version of a Microsoft Office application is running. " &
            "To complete the operation, please verify that all running MS Office applications are the same version, and try again."
    End Function
    Public Function dmFilterAll() As String
        Dim strAns As String
        ' The description and the pattern are joined by a null character, the layout that Win32
        ' file-dialog filter strings use.
        strAns = "All Files (*.*)" & Chr(0) & "*.*"
        dmFilterAll = strAns
    End Function
    Public Function dmFilterPPT() As String
        Dim strAns As String
        ' The pattern also matches the .pptx, .pptm, .potx and .potm extensions, which the
        ' description text does not list.
        strAns = "PowerPoint Files (*.ppt;*.pot)" & Chr(0) & "*.ppt;*.pot;*.pptx;*.pptm;*.potx;*.potm"
        dmFilterPPT = strAns
    End Function
    ''' <summary>
    ''' Shared, unlike the other filter functions, so it can be called without an instance.
    ''' </summary>
    Public Shared Function dmFilterXL() As String
        Dim strAns As String
        strAns = "Excel Files (*.xls;*.xlt;*.xlsm;*.xlsb;*.xlsx;*xltx)" & Chr(0) & "*.xls;*.xlt;*.xlsm;*.xlsb;*.xlsx;*.xltx"
        dmFilterXL = strAns
    End Function
    Public Function BelreVoAppNames(ByVal vOriginalname As String) As String
        ' Delegates to mConst, which does the name mapping.
        BelreVoAppNames = mConst.BelreVoAppNames(vOriginalname)
    End Function
    ''' <summary>
    ''' The current user's registry root, as the products' settings calls take it.
    ''' </summary>
    Public ReadOnly Property HKEY_CURRENT_USER As Integer
        Get
            ' Forwards the value from iWinAPI so callers of this class need no second import.
            Return iWinAPI.HKEY_CURRENT_USER
        End Get
    End Property
    'End mConst Support

    ''' <summary>
    ''' ExportChartSeletionIsInvalid message constant
    ''' </summary>
    ''' <value>The dm export chart seletion is invalid.</value>
    Public ReadOnly Property dmExportChartSeletionIsInvalid() As String
        Get
            ' CrLf places the advice on its own line in the message box.
            Return "Export Chart As Picture cannot be completed with a grouped object." & ControlChars.CrLf &
                "Please ungroup this chart or select a new one and try again."
        End Get
    End Property

    ''' <summary>
    ''' dmImportChartSeletionIsInvalid message constant
    ''' </summary>
    ''' <value>The dm import chart selection is invalid.</value>
    Public ReadOnly Property dmImportChartSeletionIsInvalid() As String
        Get
            Return "Import Chart As Picture cannot be completed with a grouped object." & ControlChars.CrLf &
                "Please ungroup this chart or select a new one and try again."
        End Get
    End Property

    Public ReadOnly Property dmImportShapeIsNotAGroup() As String
        Get
            Return "Please select a group in Excel to perform this operation."
        End Get
    End Property

    Public ReadOnly Property dmExportShapeIsNotAGroup() As String
        Get
            Return "Please select a valid Excel group to send to Microsoft PowerPoint as a picture."
        End Get
    End Property

    Public ReadOnly Property dmErrorGroupUngroupedOrDeleted() As String
        Get
            ' Two CrLf pairs leave a blank line before the advice.
            Return "The original group may have been ungrouped or deleted." & ControlChars.CrLf & ControlChars.CrLf &
                    "Please re-export to PowerPoint to restore the link"
        End Get
    End Property

    ''' <summary>
    ''' Message when replacing bookmark in PowerPoint or Word during export/import
    ''' </summary>
    Public Shared Function dmMessageReplaceLinkInBookmarkDuringImportIntoTable(vWord As Boolean, vImport As Boolean) As String
        ' Example: vWord=True and vImport=False give "Cannot export selected data to Word
        ' because...", and Word is repeated in the removal question.
        Dim officeApplication As String = If(vWord, "Word", "PowerPoint")
        Dim operationType As String = If(vImport, "import", "export")

        ' The + signs join strings only, so they act like & here.
        Return "Cannot " & operationType & " selected data to " & officeApplication & " because you have already selected linked text " &
            "(enclosed within a Word bookmark) or a linked table." & vbNewLine + vbNewLine +
            "Do you wish to remove the existing linked text in " & officeApplication & " and continue?" & vbNewLine + vbNewLine +
            "Click 'YES' to replace the entire linked text region with the newly imported item." & vbNewLine +
            "Click 'NO' to cancel the operation."
    End Function

    ''' <summary>
    ''' Message when replacing table in PowerPoint during export
    ''' </summary>
    Public Shared Function dmMessageReplaceLinkDuringImportToLinkedPowerPointTable(vImport As Boolean) As String
        ' Only the direction varies, and the target application is always PowerPoint.
        Dim operationType As String = If(vImport, "import", "export")

        Return "Cannot " & operationType & " selected data to PowerPoint because you have already selected linked text or a linked table." & vbNewLine + vbNewLine +
            "Do you wish to remove the existing linked text in PowerPoint and continue?" & vbNewLine + vbNewLine +
            "Click 'YES' to replace the entire linked text region with the newly " + operationType + "ed item." & vbNewLine +
            "Click 'NO' to cancel the operation."
    End Function

    ''' <summary>
    ''' Message when trying to Import/export a single cell in PPT linked to an Excel.
    ''' Import/export as text is not allowed in this href case.
    ''' </summary>
    Public Shared Function dmMessageInvalidExportAsTextIntoLinkedPowerPointTable(vImport As Boolean) As String
        Dim operationType As String = If(vImport, "import", "export")

        ' Example: vImport=False gives "Cannot export cell as text to PowerPoint because...".
        Return "Cannot " & operationType & " cell as text to PowerPoint because you have selected an already linked table."
    End Function


#Region "DMT - Published Strings"
    '//Object names
    ''' <summary>
    ''' RalroMex Templating string used in saving metadata in the word doc
    ''' </summary>
    Public ReadOnly Property dmResource00DMT() As String
        Get
            ' Fixed label text, so changing it changes what is written into documents.
            Return "RalroMex Templating"
        End Get
    End Property

#End Region

    ' Class to transfer return values from iMSGraph
    Public Class MSGraphRet
        ''' <summary>
        ''' Plain public fields with no checks: values are exactly what the producer assigned, and
        ''' unassigned fields keep their defaults (0, Nothing, False).
        ''' </summary>
        Public NumRows As Integer
        Public NumCols As Integer
        Public DateFormats As Object
        Public TempWkbName As String
        Public UseFileImport As Boolean
    End Class

End Class
