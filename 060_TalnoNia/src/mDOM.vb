' Holds the product's shared state as module-wide fields: the Excel application, the VB, XL and
' link library handles, formatting option flags and a chart tool. NewPublic sets HostApp and two
' of the library handles. UpdateCOISettings then creates the link library and switches off Excel's
' stale-value formatting once. Terminate disposes the link library and clears the handles.
' TargetAppReady serves iGlobal's PowerPoint check, and SettingsMgr serves mPL's colour setters.
Imports DMUtilities
Imports DMXLLibB.iConst2
Imports DMLinkLib_NET
Imports DMVBLibB
Imports DMVBLibB.iConst


Imports Microsoft.Office.Interop.Excel
Imports System.Windows.Forms
Imports TalnoNia.ChartTool
Imports EvtaTra
Imports EvtaTra.Utilities
Imports GaldaTro

Friend Module mDOM
    Private Const SheetXLT As String = "Sheet.xlt"
    Private Const SheetXLT2007 As String = "Sheet.xltx"

    Public XLHolder As cXL

    ''' <summary>
    ''' Set by NewPublic and cleared by Terminate, so it is Nothing outside that span.
    ''' </summary>
    Property HostApp As Microsoft.Office.Interop.Excel.Application

    Public oDMVBLib As iVBLibPublic
    Public oDMLinkLib As diDMLinkLib
    Public oDMXLLib As GaldaTro.iXLLibPublic
    Public StdTags As DMVBLibB.iStdTags
    Public bCancel As Boolean
    Public CapitalizeHeaders As Boolean
    Public PlaceNumberFormats As Boolean
    Public ReformatNegatives As Boolean
    Public WarnAboutErrors As Boolean
    Public CheckSpelling As Boolean
    Public Prepositions
    Public Companies
    Public NumberFormatsBefore
    Public NumberFormatsAfter
    Public WrapErrorCells As Boolean
    Public ErrorMessages
    Public ChartingTool As New ChartTool.ChartTool

    ''' <summary>
    ''' Returns the XL library's shared SettingsMgr. When that is Nothing, the thrown exception is
    ''' logged and the property returns Nothing, so callers such as mPL's colour setters can receive
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property SettingsMgr() As DMCoiCom.SettingsMgr
        Get
            Try
                Dim settingsMgrLocal = GaldaTro.iXLLibPublic.SettingsMgr
                If settingsMgrLocal Is Nothing Then Throw New ApplicationException("Settings Manager in XLLib not initalized")

                Return settingsMgrLocal
            Catch ex As Exception
                Logger.LogError(ex.Message, 4)
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Reads the registry flag HaveUncheckedStaleValues under OfficeIntegration, which is False
    ''' when absent. Only when the flag is False and Excel has the feature does it set
    ''' FormatStaleValues off and write True, so later starts leave the setting alone. Without the
    ''' feature, the flag stays False and the check repeats at each start.
    ''' </summary>
    Public Sub OneTimeDisableStaleValuesFeature()
        Try
            Dim haveDisabled As Boolean = BelreVo.Utilities.Atlas.RegistryHelper.GetRegistryBoolSetting("OfficeIntegration", "HaveUncheckedStaleValues", False)

            Dim xlApp = New BelreVo.Utilities.Office.Excel.ExcelApplication(HostApp)

            If Not haveDisabled AndAlso xlApp.HasStaleValuesFeature Then
                xlApp.OfficeApp.FormatStaleValues = False
                BelreVo.Utilities.Atlas.RegistryHelper.SetRegistryBoolSetting("OfficeIntegration", "HaveUncheckedStaleValues", True)
            End If

        Catch ex As Exception
            Logger.LogError("Error during stale value feature check", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each call returns a new instance.
    ''' </summary>
    Public Function CallPPT() As PowerPointExternalCalls
        Return New PowerPointExternalCalls
    End Function

    Public Function CallWord() As WordExternalCalls
        Return New WordExternalCalls
    End Function

    ''' <summary>
    ''' Whether the Office application a send goes to can take it; only PowerPoint is checked.
    ''' </summary>
    Public Function TargetAppReady(vOfficeApp As String) As Boolean
        If vOfficeApp = oDMVBLib.iConst(False).dmOfficeAppPPT Then Return mPPA.CanSendToPPT(mPPA.GetOpenPPT)
        Return True
    End Function

    ''' <summary>
    ''' Product start, after NewPublic: makes the link library and switches off Excel's stale values once.
    ''' </summary>
    Public Sub UpdateCOISettings()
        ' Created only when missing, so a second call keeps the existing link library.
        If oDMLinkLib Is Nothing Then oDMLinkLib = New diDMLinkLib
        OneTimeDisableStaleValuesFeature()
    End Sub

    ''' <summary>
    ''' Product end: lets the libraries go; the link library unregisters the product.
    ''' </summary>
    Public Sub Terminate()
        ' The link library is disposed before its reference is dropped. Then each handle is
        ' cleared, so later use of them sees Nothing.
        If oDMLinkLib IsNot Nothing Then oDMLinkLib.Dispose()
        oDMLinkLib = Nothing
        oDMXLLib = Nothing
        oDMVBLib = Nothing
        HostApp = Nothing
    End Sub

End Module
