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

End Module
