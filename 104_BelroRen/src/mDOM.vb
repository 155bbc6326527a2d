Imports Excel = Microsoft.Office.Interop.Excel

Module mDOM
   Public oDMVBLib As DMVBLibB.iVBLibPublic    'VBLibB object
   Public oDMLinkLib As diDMLinkLib 'DMLinkLib/DMXLLib object
   ''' <summary>
   ''' The modules read the host Excel instance through this property. It must be set before they
   ''' run.
   ''' </summary>
   Public Property HostApp As Excel.Application 'host application object variable
   Public CachedSourceFiles As Collection 'holds source file paths/links from Grand Unified Form
   Public AccessLevel As DMVBLibB.iEnum.ConstAccessLevel   'dmSuperUserPowerUser or dmStandardUser
   Public bProgramLoaded As Boolean
   Public bCancel As Boolean 'TRUE=User requests cancel
   Private gAppWkb As Excel.Workbook

   ''' <summary>
   ''' The property's setter is empty, so the assigned value is discarded. Only evaluating
   ''' ReplaceNativeExcelOps has effect.
   ''' </summary>
   Public Sub AppSpecificInit()
      'Application-specific initialization.
      CommandeerNativeExcelOps(False) = ReplaceNativeExcelOps()
   End Sub
   Public oDMXLLib As GaldaTro.iXLLibPublic 'DMXLLibB object

   ''' <summary>
   ''' Whether the DM cut, copy and paste stand in for Excel's own (the user setting
   ''' ReplaceNativeExcelOps; off unless set).
   ''' </summary>
   Public Function ReplaceNativeExcelOps() As Boolean
      Return String.Equals(GetBasicSetting(dmRegReplaceNativeExcelOps, "False"), "True", StringComparison.OrdinalIgnoreCase)
   End Function

   ''' <summary>
   ''' The product's user settings (the options form's, the number formats), kept where the link
   ''' library keeps its own.
   ''' </summary>
   Public Function GetBasicSetting(vName As String, Optional vFactoryDefault As String = "") As String
      Return CType(SDMUtilities.Utilities.SettingsWrapper.Online, SDMUtilities.Utilities.BaseSettings).GetStringValue("RalroMex/SourceDocumentManager/UserSettings", vName, vFactoryDefault)
   End Function

   Public Sub SetBasicSetting(vName As String, vValue As String)
      CType(SDMUtilities.Utilities.SettingsWrapper.Online, SDMUtilities.Utilities.BaseSettings).SetStringValue("RalroMex/SourceDocumentManager/UserSettings", vName, vValue)
   End Sub
End Module
