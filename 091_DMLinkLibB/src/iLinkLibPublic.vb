Imports BelreVo.Interop.DMNative
Imports SDMUtilities
Imports SDMUtilities.Models
Imports SDMUtilities.Utilities
Imports SDMUtilities.DMAPI

''' <summary>
''' This stores the public interface for iLink, including public Properties and Methods.
''' </summary>
Public Class iLinkLibPublic
    Implements IStringSettingsStorage
    ''' <summary>
    ''' Members have implicit values, so None is 0 and reordering them changes the value of every
    ''' member after the moved one.
    ''' </summary>
    Public Enum dmTransferOptions
        None
        Replace
        Append
        CreateContextLink
        dmExportFail = None
        dmReplaceCell = Replace
        dmExportContextAndLink = CreateContextLink
        dmTransferOptionNo = None
        dmTransferOptionReplace = Replace
        dmTransferOptionAdd = Append
        dmTransferOptionPaste = CreateContextLink
    End Enum

    Private gParseLib As iParseLib
    Private gTools As iTools


    ''' <summary>
    ''' The library's user settings (RalroMex/SourceDocumentManager/UserSettings), as the source
    ''' document manager keeps its own in them.
    ''' </summary>
    Public Function GetSetting(key As String, Optional defaultValue As String = "") As String Implements IStringSettingsStorage.GetSetting
        Return mDom.GetBasicSetting(key, defaultValue)
    End Function

    Public Sub SetSetting(key As String, value As String) Implements IStringSettingsStorage.SetSetting
        mDom.SetBasicSetting(key, value)
    End Sub

    ''' <summary>
    ''' Takes a product (by its name) off the library's products, where it stands.
    ''' </summary>
    Public Sub RemoveProduct(vProductName As String)
        If LinkLibProducts IsNot Nothing AndAlso LinkLibProducts.Contains(vProductName) Then LinkLibProducts.Remove(vProductName)
    End Sub

    ''' <summary>
    ''' True for the document manager's PDF sources (its own PDF, or one linked by address).
    ''' </summary>
    Public Function IsSrcDocMgrPdfApp(vSourceApp As iLinkLibConst.dmSourceApp) As Boolean
        Return vSourceApp = iLinkLibConst.dmSourceApp.dmSrcPDFX OrElse vSourceApp = iLinkLibConst.dmSourceApp.dmSrcWebLink
    End Function
    ''' <summary>
    ''' Loads the library for this caller (its products list), once; vLoaded tells whether it is loaded.
    ''' </summary>
    Public Sub NewPublic(ByRef vLoaded As Boolean)
        If Not LinkLibLoaded Then
            If LinkLibProducts Is Nothing Then LinkLibProducts = New Microsoft.VisualBasic.Collection
            LinkLibLoaded = True
        End If
        vLoaded = LinkLibLoaded
    End Sub

    Public Function NewSource() As iSource
        Return New iSource
    End Function

    Public Function NewDocDefn() As iDocDefn
        Return New iDocDefn
    End Function

    Public Function NewDMTable(vRowCount As Integer, vColCount As Integer) As iDMTable
        Dim lTable As New iDMTable
        lTable.Create(vRowCount, vColCount)
        Return lTable
    End Function

    Public Function NewAppConn() As iAppConn
        Return New iAppConn
    End Function

    ''' <summary>
    ''' A source read from its stored XML (the Src element); Nothing when the XML does not load.
    ''' </summary>
    Public Function NewSourceFromXML(vXML As String, Optional vDecryptionKey As String = "", Optional vUnicodeReadable As Boolean = False) As iSource
        Dim lSource As New iSource
        If lSource.LoadFromXMLStr(vXML) Then Return lSource
        Return Nothing
    End Function

    Public Function NewLinkedPart(vSource As iSource, vCurrentValue As Object, vInstance As Integer) As iLinkedPart
        Return New iLinkedPart With {.Source = vSource, .CurrentValue = vCurrentValue, .Instance = vInstance}
    End Function

    ''' <summary>
    ''' The linked parts as one array, in their order, as the target application takes them.
    ''' </summary>
    Public Function VarFromLinkedParts(vLinkedParts As DMUtilities.CompatibleCollection, vKey As String, vUnicodeReadable As Boolean, vIgnoreStored As Boolean) As Object
        If vLinkedParts Is Nothing Then Return Nothing
        Return vLinkedParts.Cast(Of Object).ToArray()
    End Function

    ''' <summary>True for the workstation's own documents.</summary>
    Public Function IsFdstpSourceApp(vSourceApp As iLinkLibConst.dmSourceApp) As Boolean
        Return vSourceApp = iLinkLibConst.dmSourceApp.dmSourceAppBelreVo
    End Function

    Public Function IsSrcDocMgrOnlineApp(vSourceApp As iLinkLibConst.dmSourceApp) As Boolean
        Return vSourceApp = iLinkLibConst.dmSourceApp.dmSourceAppDocMgrHtmlOnline OrElse vSourceApp = iLinkLibConst.dmSourceApp.dmSourceAppDocMgrPdfOnline
    End Function

    Public Sub DMActivateWindow(vHwnd As Integer)
        DMVBLibB.iWinAPI.ReallySetForegroundWindow(New IntPtr(vHwnd))
    End Sub

    Public Function GetBasicSetting(vName As String, Optional vFactoryDefault As String = "") As String
        Return mDom.GetBasicSetting(vName, vFactoryDefault)
    End Function

    Public Sub SetBasicSetting(vName As String, vValue As String)
        mDom.SetBasicSetting(vName, vValue)
    End Sub

    ''' <summary>The text appended to a linked formula in Excel (e.g. "*1000").</summary>
    Public Property AdjustmentXL As String
        Get
            Return GetBasicSetting("AdjustmentXL", "")
        End Get
        Set(value As String)
            SetBasicSetting("AdjustmentXL", value)
        End Set
    End Property

    Public Property Factor As String
        Get
            Return GetBasicSetting("Factor", "1")
        End Get
        Set(value As String)
            SetBasicSetting("Factor", value)
        End Set
    End Property

    ''' <summary>1 activates the target application after an export, 2 leaves it.</summary>
    Public Property ActivateTargetAppOnExport As Short
        Get
            Return CShort(Val(GetBasicSetting("ActivateTargetAppOnExport", "1")))
        End Get
        Set(value As Short)
            SetBasicSetting("ActivateTargetAppOnExport", CStr(value))
        End Set
    End Property

    Public Property MoveDownXL As Boolean
        Get
            Return CBool(GetBasicSetting("MoveDownXL", "True"))
        End Get
        Set(value As Boolean)
            SetBasicSetting("MoveDownXL", CStr(value))
        End Set
    End Property

    ''' <summary>The library's parser of numbers and dates.</summary>
    Public Function iParseLib() As iParseLib
        If gParseLib Is Nothing Then gParseLib = New iParseLib
        Return gParseLib
    End Function

    Public Function NewDMStyle() As iDMStyle
        Return New iDMStyle
    End Function
End Class
