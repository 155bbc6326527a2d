#Region "Imports"
Imports Microsoft.Office.Interop

Imports EvtaTra.Utilities
#End Region

Public Class iXLLibPublic

#Region "Variables"

#Region "Private XL Lib Objects: Instances of the classes"
    ''' <summary>
    ''' Private, so other classes reach these only through members of this class.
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
    ''' Created with the instance, so ModelingToolsSettings has a value from the first read and
    ''' returns this same field each time.
    ''' </summary>
    Private gModelingTools As New AtlasSettings.ModelingTools
#End Region

#End Region    'Variables


#Region "AtlasSettings"
    Public ReadOnly Property ModelingToolsSettings() As AtlasSettings.ModelingTools
        Get
            Return gModelingTools
        End Get
    End Property
#End Region

#Region "Utilities"
    ''' <summary>
    ''' Shared and read through mDOM on every call, so no instance is needed and nothing is cached
    ''' here.
    ''' </summary>
    Public Shared ReadOnly Property SettingsMgr() As DMCoiCom.SettingsMgr
        Get
            Return mDOM.SettingsMgr
        End Get
    End Property
    ''' <summary>
    ''' Delegates to mDOM; none of this instance's fields are involved.
    ''' </summary>
    Public Sub ClearOutClipboard()
        mDOM.ClearoutClipboard()
    End Sub

#End Region

End Class
