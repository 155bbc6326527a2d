''' <summary>
''' Shared constants: registry and setting names, XML element names and the version marker, list and
''' tree delimiters, and command-line parameter prefixes. Several of them repeat keys that other
''' files write as literals. dmMoveDownXL, dmFactor, dmAdjustmentXL and
''' dmRegActivateTargetAppOnExport match iLinkLibPublic's setting keys, and the two symbol names
''' match iParseLib's reads. Changing one side alone would make the two read and write different
''' settings.
''' </summary>
Module mConst

#Region " Tagged Text Registry Keys "

    ''' <summary>The company</summary>
	Public Const dmCompany As String = "RalroMex"
	''' <summary>The name of the application, Excel Help is shared among all programs</summary>
	Public Const dmLibName As String = "Link Library"
	''' <summary>The caption to put on all XLinkLib dialogs</summary>
	Public Const dmPlainCaption As String = "BelreVo"
	''' <summary>The registry location to put this</summary>
	Public Const dmRegKeySoftware As String = "SOFTWARE"
	''' <summary>
	''' Holds the same "SOFTWARE" text as dmRegKeySoftware, followed by the company key.
	''' </summary>
	Public Const dmRegKeyCompany As String = "SOFTWARE" & "\" & dmCompany

#End Region

#Region " Browser Hook Constants "

    ''' <summary> XML Version # Meant to track the version of XMl file stored by this object</summary>
	Public Const dmXMLVersionLinkLib As String = "C591227E-C126-49DE-B816-0EB840665770"
	Public Const dmXLinkBHOFormCaption As String = "RalroMex XLink Browser Hook"
	Public Const dmRegBrowserTimeout As String = "BrowserTimeout"
	Public Const dmBrowserTimeoutDefault As Integer = 15
	Public Const dmRegDocBodyStartLen As String = "LenDocBodyStart"
	Public Const dmDefDocBodyStartLen As Integer = 50

#End Region

#Region " Xml constants "
	Public Const dmRegFootnoteSymbols As String = "FootnoteSymbols"
	Public Const dmRegCurrencySymbols As String = "CurrencySymbols"
	Public Const dmDelimRegList As String = "`@_@`"
	Public Const dmTreeUIDDelim As String = "~**~"
	Public Const dmTreeSuffixDelim As String = "~||~"
	Public Const dmTreeRegBackSlash As String = "%SLASH%"
	Public Const dmTreeDefaultValueName As String = "DEFTEXT"
	''' <summary>
	''' Without an As clause, the constant takes the String type of its value.
	''' </summary>
	Public Const dmTreeFlatChildUIDNode = "UIDs"
	Public Const dmTreeFlatFileExt As String = ".xml"

	Public Const dmTreeFlatIDDelim As String = "`"
	Public Const dmTreeFlatDocPropPrefix As String = ""

#End Region

#Region " Advanced Settings Constants "
	Public Const dmAlwaysUseUNC As String = "AlwaysUseUNC"
	Public Const dmMoveDownXL As String = "MoveDownXL"
	Public Const dmFactor As String = "Factor"
	Public Const dmAdjustmentXL As String = "AdjustmentXL"
	Public Const dmMoveDownDB As String = "MoveDownDB"
	Public Const dmAdjustmentDB As String = "AdjustmentDB"

	Public Const dmRegActivateTargetAppOnExport As String = "ActivateTargetAppOnExport"

#End Region

#Region " XMLSourceDocDefn constants "

	''' <summary>
	''' Must equal the Stp element that iStep.ToXMLNode writes, since iStep.LoadFromXMLStr looks for
	''' this name.
	''' </summary>
	Public Const dmXMLStep As String = "Stp"
	Public Const dmDocDefnMarkupExt As String = "xml"

	''' <summary>
	''' Same text as iDocDefn.gcDocDefn, which iSource uses to find the definition element.
	''' </summary>
	Public Const dmXMLDocDefn As String = "DocDefn"
	Public Const dmAppendCache As String = "_CACHE"
	Public Const dmRegMSOfficePath = "Software\Microsoft\Office\"

	Public Const dmRegExcel As String = ".0\Excel"
	Public Const dmRegXLInstallRoot As String = ".0\Excel\InstallRoot"
	Public Const rensaLorCLSIDPath As String = "Software\Classes\Excel.Application\CLSID"

#End Region

#Region " Url Protocol Constants "

	''' <summary>
	''' Each prefix includes its trailing colon, so the parameter's value follows it directly.
	''' </summary>
	Public Const dmParamUrlHeader As String = "/url:"
	Public Const dmParamTargetControlHeader As String = "/targetControl:"
	Public Const dmParamLinkTypeHeader As String = "/linkType:"
	Public Const dmParamLaunchSourceHeader As String = "/source:"
	Public Const dmParamDestinationHeader As String = "/destination:"
	Public Const dmParamDocnameHeader As String = "/fdsdocname:"
	Public Const dmParamShowSidebar As String = "/showsidebar:"

#End Region

End Module
