' Gathers the tool pack's constants in one module, so any code in the project can read them
' unqualified. They cover product identity, menu, help, registry, tag and command-name values. The
' one computed member builds the auxiliary folder path from the VB library's file locations.
Imports BelreVo.Excel

Module mConst

#Region "RalroMex Constants"

    Public Const dmCompany As String = "RalroMex"

    ' PRODUCT NAME
    Public Const DMProductName As String = "Modeling ToolPack"
    Public Const dmProductFullName = "RalroMex Modeling ToolPack"

    Public Const dmProductCodeName As String = "ModelingToolPack"

    Public Const dmEntRegID As String = "2EE3B736-E8EE-4385-87AE-76F43B86E520"

    ' CAPTION
    Public Const dmPlainCaption As String = "Northwind"

    ' DEFAULT MENU TITLE
    Public Const dmDefMenuTitle As String = "&Modeling ToolPack"

    ' BITMAP PREVIEW FILE NAME
    Public Const dmBmpPreviewFileName As String = "Preview.bmp"

    ' REGISTRY VALUES
    Public Const dmRegMenuTitle As String = "MenuTitle"

    Public Const dmMTOnlineHelpModule As String = "modeling_tools"
    Public Const dmMTOnlineHelpTopicOverview As String = "modeling_toolpack_overview"

    Public Const dmSumBar As String = "'------"

    Public Const dmTagNameProjStart As String = "bdm.projection_start.edm"
    Public Const dmTagNameRatioDen As String = "bdm.ratio_denominator.edm"
    Public Const dmTagNameTrigger As String = "bdm.trigger.edm"
    Public Const dmTagNameLinkedLookupTableCase As String = "bdm.first_lookup_table_case.edm"

    Public Const dmRegEnableTagging As String = "EnableTagging"

#Region "Auxiliary File"

    ''' <summary>
    ''' Queries the VB library on every read instead of caching the result. Code that builds file
    ''' paths should use the default form, which ends in a backslash, while vForDisplay returns the
    ''' bare folder for showing to users.
    ''' </summary>
    Public ReadOnly Property AuxFileFolderPath(Optional vForDisplay As Boolean = False) As String
        Get
            If vForDisplay Then
                Return oDMVBLib.iFileLocations(False).ToolPackAuxFolderPath()
            Else
                Return oDMVBLib.iFileLocations(False).ToolPackAuxFolderPath() & "\"
            End If
        End Get
    End Property

#End Region

#Region "Commands"
    ''' <summary>
    ''' One display name per command. Changing one of these strings changes the name everywhere the
    ''' constant is used.
    ''' </summary>
    Public Const dmAddGrowthDriverName As String = "Add Growth Driver"
    Public Const dmAddRatioDriverName As String = "Add Ratio Driver"
    Public Const dmAddPriceVolumeDriverName = "Add Price * Volume Buildup"
    Public Const dmAddMarketShareDriverName = "Add Market Size * Market Share Buildup"
    Public Const dmAddOtherMultipleDriverName = "Add Other Product Buildup"
    Public Const dmAddLookupTableName As String = "Add Lookup Table"
    Public Const dmReplicateModuleName As String = "Replicate Module"
    Public Const dmSummarizeSumPartsName As String = "Insert Sum Summary"
    Public Const dmSumContributionName As String = "Insert Contribution Analysis"
    Public Const dmInsertCAGRName As String = "Insert CAGR"
    Public Const dmConvertCAGRName As String = "Convert CAGR"
#End Region

#End Region

#Region "RalroMex Global Constants"

    Public Const dmDefDummyValue As String = "100"

    Public Const dmProductCodeNamesToolPack As String = "ModelingToolPack"

    Public Const dmToolPackFullCaption As String = ""
    Public Const dmToolPackShortFullCaption As String = ""

#End Region

    ''' <summary>
    ''' Three product modes, numbered 0 to 2 and held as Long; a new mode needs a number that is not
    ''' yet used.
    ''' </summary>
    Public Const dmProductModePriceVolume As Long = 0
    Public Const dmProductModeMarketShare As Long = 1
    Public Const dmProductModeOther As Long = 2

End Module
