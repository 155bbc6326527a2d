' Entry point of the library. Init stores the host in the shared mDOM module and fills it with
' settings, product descriptors and this instance's module objects; the accessors below create
' each module object on first use. Because Init stores the accessors' own instances, mDOM and this
' class share the same objects until an accessor is called with vNew, which replaces only the
' cached field. Init or NewPublicNonDM has to run before code that reads mDOM, and XLLibLoaded is
' set only after every step has succeeded.
#Region "Imports"
Imports Microsoft.Office.Interop

Imports EvtaTra.Utilities
#End Region

Public Class iXLLibPublic

#Region "Variables"

#Region "Private XL Lib Objects: Instances of the classes"
    ''' <summary>
    ''' One cached field per accessor below; each stays Nothing until its accessor is first called.
    ''' </summary>
    Private gBlackFontsSettings As BlackFontsSettings
    Private gAutoColor As iAutoColor
    Private gChartXL As iChartXL
    Private gChartXL2 As iChartXL2
    Private gShapeXL As iShapeXL
    Private gConst As iXLLibConst
    Private gControl As iControl
    Private gDisplay As iDisplay
    Private gFormula As iFormula
    Private gIntlXL As iIntlXL
    Private gMenu As iMenu
    Private gProduct As iXLLibProduct
    Private gRange As iRange
    Private gRange2 As iRange2
    Private gUndoRedo As iUndoRedo
    Private gWorkbook As iWorkbook
    Private gWorkbook2 As iWorkbook2
    Private gWorksheet As iWorksheet
    Private gWorksheet2 As iWorksheet2

    Private gSafeXLCalls As SafeXLCalls

    ''' <summary>
    ''' Created with the instance and never replaced, so ModelingToolsSettings always returns this
    ''' one object.
    ''' </summary>
    Private gModelingTools As New AtlasSettings.ModelingTools
#End Region

#End Region    'Variables


#Region "Start"
    ''' <summary>
    ''' Connects the library to Excel before a product's NewPublic is handed it: the host, the VB
    ''' library, the settings manager in the COI director, the products whose registry values the
    ''' library reads (black fonts: PresLink; AutoColor; undo: FastTrack) and the module objects.
    ''' </summary>
    Public Sub Init(ByVal vHostApp As Excel.Application)
        mDOM.HostApp = vHostApp
        mDOM.oDMVBLib = New diDMVBLib
        ' The settings manager wraps a COM object created late-bound from its ProgID. If creation
        ' throws, the remaining steps are skipped and XLLibLoaded stays False.
        mDOM.SettingsMgr = New DMCoiCom.SettingsMgr With {.gSettingsMgr = CreateObject("BelreVo.CoiDirector")}
        mDOM.BlackFontsProduct = New DMVBLibB.iVBLibProduct With {.gCodeName = mDOM.oDMVBLib.iConst.dmProductCodeNamesPresLinkXL}
        mDOM.AutoColorProduct = New DMVBLibB.iVBLibProduct With {.gCodeName = mDOM.oDMVBLib.iConst.dmProductCodeNamesAutoColor}
        mDOM.UndoRedoProduct = New DMVBLibB.iVBLibProduct With {.gCodeName = mDOM.oDMVBLib.iConst.dmProductNamesFastTrackXL}
        mDOM.XLLibProducts = New Collection
        ' Each call goes through this instance's accessor, so the objects in mDOM are the ones
        ' later accessor calls return.
        mDOM.oRange = iRange()
        mDOM.oRange2 = iRange2()
        mDOM.oWorkbook = iWorkbook()
        mDOM.oWorkbook2 = iWorkbook2()
        mDOM.oWorksheet = iWorksheet()
        mDOM.oWorksheet2 = iWorksheet2()
        mDOM.oFormula = iFormula()
        mDOM.oIntlXL = iIntlXL()
        mDOM.oChartXL = iChartXL()
        mDOM.oChartXL2 = iChartXL2()
        mDOM.oControl = iControl()
        mDOM.oMenu = iMenu()
        mDOM.oUndoRedo = iUndoRedo()
        mDOM.oBlackFonts = BlackFontsSettings()
        mDOM.oSafeXLCalls = SafeXLCalls()
        ' Set last, so a failed Init leaves it False and a later NewPublicNonDM tries again.
        mDOM.XLLibLoaded = True
    End Sub

    ''' <summary>
    ''' The start of a caller that wants only the library's undo and redo, outside the products (the
    ''' DM factory's undo controller, which then asks iUndoRedo): connects it to vHostApp as Init
    ''' does, unless an add-in has connected it already. The factory passes Nothing as vUnused.
    ''' </summary>
    Public Sub NewPublicNonDM(ByVal vHostApp As Excel.Application, ByVal vUnused As Object)
        ' Only XLLibLoaded is checked, so once it is set, a different vHostApp passed here is
        ' ignored.
        If Not mDOM.XLLibLoaded Then Init(vHostApp)
    End Sub
#End Region

#Region "Library objects: made on first use, or anew when vNew"
    Public Function iConst(Optional vNew As Boolean = False) As iXLLibConst
        ' vNew always makes a new object and drops the cached one. Objects handed out earlier,
        ' including the one Init stored in mDOM, are not replaced.
        If vNew OrElse gConst Is Nothing Then gConst = New iXLLibConst
        Return gConst
    End Function

    Public Function iAutoColor(Optional vNew As Boolean = False) As iAutoColor
        If vNew OrElse gAutoColor Is Nothing Then gAutoColor = New iAutoColor
        Return gAutoColor
    End Function

    Public Function BlackFontsSettings(Optional vNew As Boolean = False) As BlackFontsSettings
        If vNew OrElse gBlackFontsSettings Is Nothing Then gBlackFontsSettings = New BlackFontsSettings
        Return gBlackFontsSettings
    End Function

    Public Function iChartXL(Optional vNew As Boolean = False) As iChartXL
        If vNew OrElse gChartXL Is Nothing Then gChartXL = New iChartXL
        Return gChartXL
    End Function

    Public Function iChartXL2(Optional vNew As Boolean = False) As iChartXL2
        If vNew OrElse gChartXL2 Is Nothing Then gChartXL2 = New iChartXL2
        Return gChartXL2
    End Function

    Public Function iShapeXL(Optional vNew As Boolean = False) As iShapeXL
        If vNew OrElse gShapeXL Is Nothing Then gShapeXL = New iShapeXL
        Return gShapeXL
    End Function

    Public Function iControl(Optional vNew As Boolean = False) As iControl
        If vNew OrElse gControl Is Nothing Then gControl = New iControl
        Return gControl
    End Function

    Public Function iFormula(Optional vNew As Boolean = False) As iFormula
        If vNew OrElse gFormula Is Nothing Then gFormula = New iFormula
        Return gFormula
    End Function

    Public Function iIntlXL(Optional vNew As Boolean = False) As iIntlXL
        If vNew OrElse gIntlXL Is Nothing Then gIntlXL = New iIntlXL
        Return gIntlXL
    End Function

    Public Function iMenu(Optional vNew As Boolean = False) As iMenu
        If vNew OrElse gMenu Is Nothing Then gMenu = New iMenu
        Return gMenu
    End Function

    Public Function iRange(Optional vNew As Boolean = False) As iRange
        If vNew OrElse gRange Is Nothing Then gRange = New iRange
        Return gRange
    End Function

    Public Function iRange2(Optional vNew As Boolean = False) As iRange2
        If vNew OrElse gRange2 Is Nothing Then gRange2 = New iRange2
        Return gRange2
    End Function

    Public Function iUndoRedo(Optional vNew As Boolean = False) As iUndoRedo
        ' Each new iUndoRedo is built around its own new UndoRedoCore, so vNew does not carry over
        ' the old core.
        If vNew OrElse gUndoRedo Is Nothing Then gUndoRedo = New iUndoRedo(New UndoRedo.UndoRedoCore)
        Return gUndoRedo
    End Function

    Public Function iWorkbook(Optional vNew As Boolean = False) As iWorkbook
        If vNew OrElse gWorkbook Is Nothing Then gWorkbook = New iWorkbook
        Return gWorkbook
    End Function

    Public Function iWorkbook2(Optional vNew As Boolean = False) As iWorkbook2
        If vNew OrElse gWorkbook2 Is Nothing Then gWorkbook2 = New iWorkbook2
        Return gWorkbook2
    End Function

    Public Function iWorksheet(Optional vNew As Boolean = False) As iWorksheet
        If vNew OrElse gWorksheet Is Nothing Then gWorksheet = New iWorksheet
        Return gWorksheet
    End Function

    Public Function iWorksheet2(Optional vNew As Boolean = False) As iWorksheet2
        If vNew OrElse gWorksheet2 Is Nothing Then gWorksheet2 = New iWorksheet2
        Return gWorksheet2
    End Function

    Public Function SafeXLCalls(Optional vNew As Boolean = False) As SafeXLCalls
        If vNew OrElse gSafeXLCalls Is Nothing Then gSafeXLCalls = New SafeXLCalls
        Return gSafeXLCalls
    End Function

#End Region

#Region "AtlasSettings"
    Public ReadOnly Property ModelingToolsSettings() As AtlasSettings.ModelingTools
        Get
            Return gModelingTools
        End Get
    End Property
#End Region

#Region "Utilities"
    Public Shared ReadOnly Property SettingsMgr() As DMCoiCom.SettingsMgr
        Get
            ' Shared, so it reads mDOM directly and needs no instance; it returns whatever Init
            ' stored there.
            Return mDOM.SettingsMgr
        End Get
    End Property
    Public Sub ClearOutClipboard()
        mDOM.ClearoutClipboard()
    End Sub

#End Region

End Class
