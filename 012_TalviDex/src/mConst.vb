''' <summary>
''' Holds the add-in's shared constants (product names, settings file names, settings key names,
''' action identifiers and smart-copy comparison codes) and the enums for style categories, adjust
''' status and list types. It also has a few members computed at call time: the formula length limit
''' from the host version, the auxiliary folder path, the style category names and default
''' smart-fill date ranges. These computed members read the HostApp and oDMVBLib globals, so those
''' must be assigned before the members are used. The file keeps no state of its own.
''' </summary>
Public Module mConst
#Region "Product Constants"
    Public Const dmCompany As String = "RalroMex"
    Public Const dmCompanyBelreVo = "Contoso"
    Public Const DMProductName As String = "FastTrack"
    Public Const dmProductFullName As String = "RalroMex FastTrack"
    Public Const dmProductCodeName As String = "FastTrackXL"
    Public Const dmPlainCaption As String = "Contoso"
    Public Const dmSamplesFileName As String = "SpreadsheetAndModelingToolsExamples.xls"

    Public Const dmLessonFolderName = "\Lessons\"
    Public Const dmUserDataFileNameWithoutExtension As String = "UserPreferences"
    Public Const dmHotkeyDataFileNameWithoutExtension As String = "HotKeysXL"
    Public Const xmlExtension As String = ".xml"
    ''' <summary>
    ''' Const concatenation happens at compile time, giving "UserPreferences.xml"; the default and
    ''' hotkey names below are built the same way.
    ''' </summary>
    Public Const dmUserDataFileName As String = dmUserDataFileNameWithoutExtension & xmlExtension
    Public Const dmDefUserDataFileName As String = "MyUserPreferences" & xmlExtension
    Public Const dmHotKeyFileName As String = dmHotkeyDataFileNameWithoutExtension & xmlExtension
    Public Const dmXMLVersUserSettings As String = "FAC21531-EE2E-4d69-9331-5ACFCA83BF16"
    Public Const dmRegLessonPath As String = "LessonPath"
    Public Const dmRegUseBtnHandler As String = "UseBtnHandler"
    Public Const dmRegListSeparator As String = "ListSeparator"
    Public Const dmRegCanOverwriteUserSettings As String = "CanOverwriteUserSettings"
    Public Const dmRegHighlightSelectedPrecedentDependent As String = "HighlightSelectedPrecedentDependent"
    Public Const dmRegAlwaysUnhideHidden As String = "AlwaysUnhideHidden"
    Public Const dmRegAlwaysRehideUnhidden As String = "AlwaysRehideUnhidden"
    Public Const dmRegXLBMaxSize As String = "XLBMaxSize"
    Public Const dmRegDepsProgressBarStart As String = "DepsProgressBarStart"

    Public Const SmartPrecedentsName = "Smart Precedents" 'Name = Caption = Tip
    Public Const SmartDependentsName = "Smart Dependents"
    Public Const SmartPrecedentsActionId = "RalroMexExcel.SmartPrecedents"
    Public Const SmartDependentsActionId = "RalroMexExcel.SmartDependents"

    Public Const dmFTOnlineHelpModule As String = "spreadsheet_tools"
    Public Const dmFTOnlineHelpTopicOverview As String = "fasttrack_overview"

    Public Const dmStandardTableRowMin As Integer = 2
    Public Const dmStandardTableColMin As Integer = 2
    Public Const dmDMOffStyle As String = "DM Off"
    Public Const dmFDSOffStyle As String = "FDS Off"
    Public Const dmErrorLoadingUserSettings As String = "Unable to load Contoso SpreadSheet Tools user settings files.  The files may have been damaged or installed improperly.  Please contact Contoso Support."
#End Region

    'SMART COPY CONSTANTS
    Public Const dmSmartCopyInterval As String = "INTERVAL"
    Public Const dmSmartCopyAll As String = "ALL"
    Public Const dmSmartCopyAlwaysRule As String = "ALWAYS"
    Public Const dmSmartCopyFillRule As String = "FILL"
    ''' <summary>
    ''' The numeric comparison codes run 0 to 5 without gaps, and each has a text counterpart in the
    ''' group below, so adding an operator means adding both.
    ''' </summary>
    Public Const dmSmartCopyIsNotEqual As Integer = 0
    Public Const dmSmartCopyIsGreaterThan As Integer = 1
    Public Const dmSmartCopyIsLessThan As Integer = 2
    Public Const dmSmartCopyIsEqual As Integer = 3
    Public Const dmSmartCopyIsGreaterThanOrEqual As Integer = 4
    Public Const dmSmartCopyIsLessThanOrEqual As Integer = 5

    Public Const dmSmartCopyIsNotEqualCode As String = "NOT EQUAL"
    Public Const dmSmartCopyIsGreaterThanCode As String = "GREATER THAN"
    Public Const dmSmartCopyIsLessThanCode As String = "LESS THAN"
    Public Const dmSmartCopyIsEqualCode As String = "EQUAL"
    Public Const dmSmartCopyGreaterThanEqualCode As String = "GREATER THAN OR EQUAL"
    Public Const dmSmartCopyLessThanEqualCode As String = "LESS THAN OR EQUAL"

    Public ReadOnly Property MaxFmlaLength As Long
        Get
            ' Val reads only the leading numeric part of the version string, so "16.0" gives 16
            ' and the 8192 branch, while "11.0" gives 1024; a HostApp of Nothing would throw here.
            If CSng(Val(HostApp.Version)) >= 12 Then
                MaxFmlaLength = 8192
                'V12 does have a 8192 limit, so I'll use it when defaulting for V12
            Else
                MaxFmlaLength = 1024
            End If
        End Get
    End Property

    Public ReadOnly Property AuxFileFolderPath(Optional ByVal vForDisplay As Boolean = False) As String
        Get
            ' The display form has no trailing separator. Other callers get "\" appended so they
            ' can concatenate a file name directly, such as AuxFileFolderPath &
            ' dmUserDataFileName.
            If vForDisplay Then
                AuxFileFolderPath = oDMVBLib.iFileLocations(False).FastTrackAuxFolderPath()
            Else
                AuxFileFolderPath = oDMVBLib.iFileLocations(False).FastTrackAuxFolderPath() & "\"
            End If
        End Get
    End Property

    Public Function StyleCategories() As Object
        'Changed to replace StringLib with DMLoadString
        Dim vStyleCategories
        ' ReDim with an upper bound of 15 gives 16 slots, 0 to 15. Slots 0 to 14 come from
        ' resource ids 3000 + index, and slot 15 is a fixed literal.
        ReDim vStyleCategories(15)

        vStyleCategories(0) = oDMVBLib.iString(False).DMLoadString(3000, 1)
        vStyleCategories(1) = oDMVBLib.iString(False).DMLoadString(3001, 1)
        vStyleCategories(2) = oDMVBLib.iString(False).DMLoadString(3002, 1)
        vStyleCategories(3) = oDMVBLib.iString(False).DMLoadString(3003, 1)
        vStyleCategories(4) = oDMVBLib.iString(False).DMLoadString(3004, 1)
        vStyleCategories(5) = oDMVBLib.iString(False).DMLoadString(3005, 1)
        vStyleCategories(6) = oDMVBLib.iString(False).DMLoadString(3006, 1)
        vStyleCategories(7) = oDMVBLib.iString(False).DMLoadString(3007, 1)
        vStyleCategories(8) = oDMVBLib.iString(False).DMLoadString(3008, 1)
        vStyleCategories(9) = oDMVBLib.iString(False).DMLoadString(3009, 1)
        vStyleCategories(10) = oDMVBLib.iString(False).DMLoadString(3010, 1)
        vStyleCategories(11) = oDMVBLib.iString(False).DMLoadString(3011, 1)
        vStyleCategories(12) = oDMVBLib.iString(False).DMLoadString(3012, 1)
        vStyleCategories(13) = oDMVBLib.iString(False).DMLoadString(3013, 1)
        vStyleCategories(14) = oDMVBLib.iString(False).DMLoadString(3014, 1)
        vStyleCategories(15) = "ExcelConnect"

        StyleCategories = vStyleCategories
    End Function
    ''' <summary>
    ''' The values run 1 to 14, while StyleCategories returns a zero-based array of 16 names, so the
    ''' numbers here are not the same as those array indices.
    ''' </summary>
    Public Enum DMStyleCategory
        GeneralNumberFormat = 1
        CurrencyNumberFormat = 2
        PercentNumberFormat = 3
        MultipleNumberFormat = 4
        DateNumberFormat = 5
        BinaryNumberFormat = 6
        Fonts = 7
        Underline = 8
        HAlignment = 9
        VAlignment = 10
        CellColor = 11
        Borders = 12
        Highlights = 13
        Favorites1 = 14
    End Enum

    Public Enum dmAdjustStatus
        dmInsert = 1
        dmDelete = 2
        dmFormat = 3
    End Enum

    Public Enum DMListType
        NotText = -1
        DarkBullet = 0
        WhiteBullet = 1
        Dash = 2
        Number = 3
        UCaseRomanNumeral = 4
        LCaseRomanNumeral = 5
        UCaseAlpha = 6
        LCaseAlpha = 7
        None = 8
    End Enum

    ' These represent the value of the row height for a sum bar row, 4.5 is
    ' the current one, a space used to be thought more appropriate.
    Public Const dmSumBar As String = " "
    Public Const dmOldSumBar As String = "------"
    Public Const dmSumBarRowHeight As Single = 4.5

    ''' <summary>
    ''' Untyped hex literals that fit 32 bits are Integer in VB, so these constants hold negative
    ''' Integer values, not the unsigned numbers they appear to be.
    ''' </summary>
    Public Const HKEY_CURRENT_USER = &H80000001
    Public Const HKEY_LOCAL_MACHINE = &H80000002


    Public Const ActionID_ExcelLink_Audit = "ExcelLink.Audit"
    Public Const ActionID_FQL_Lookup = "ExcelLink.FQLLookup"
    Public Const ActionID_Sidebar_Prefix = "Sidebar."
    ''' <summary>
    ''' Concatenation with the prefix yields "Sidebar.ShowDetailTab", and the next line yields
    ''' "Sidebar.ShowInsertTab".
    ''' </summary>
    Public Const ActionID_Sidebar_DetailTab = ActionID_Sidebar_Prefix & "ShowDetailTab"
    Public Const ActionID_Sidebar_InsertTab = ActionID_Sidebar_Prefix & "ShowInsertTab"
    Public Const dmValiditySidebar As String = "FuelSidebar"
    Public Const dmValidityRalroMexOnly As String = "RalroMexOnly"

    Public Function SmartFillDefaultStartDate(ByVal unit As String) As Date
        Dim dte As Date
        ' A unit other than "d", "m", "y" or "yyyy" matches no case, so the function returns the
        ' default Date value of January 1 of year 1.
        Select Case unit
            Case "d"
                ' The result is today with its time part dropped, because DateSerial takes only
                ' year, month and day.
                dte = DateSerial(Year(Now()), Month(Now()), Day(Now()))
            Case "m"
                ' This keeps the current year and day number but moves to January, which has 31
                ' days, so no day can overflow.
                dte = DateSerial(Year(Now()), 1, Day(Now()))
            Case "y", "yyyy"
                ' In year N this gives December 31 of year N-2, which starts the yearly range two
                ' full years back.
                dte = DateSerial(Year(Now()) - 2, 12, 31)
        End Select

        SmartFillDefaultStartDate = dte
    End Function
    Public Function SmartFillDefaultEndDate(ByVal unit As String) As Date
        Dim dte As Date
        ' The same fallthrough applies here: an unmatched unit returns the default Date.
        Select Case unit
            Case "d"
                ' December is handled separately so the month rolls to January of the next year.
                ' DateSerial still rolls excess days forward, so January 31 becomes
                ' DateSerial(year, 2, 31), which lands in early March.
                If Month(Now()) = 12 Then
                    dte = DateSerial(Year(Now()) + 1, 1, Day(Now()))
                Else
                    dte = DateSerial(Year(Now()), Month(Now()) + 1, Day(Now()))
                End If

            Case "m"
                ' December has 31 days, so reusing today's day number here never overflows.
                dte = DateSerial(Year(Now()), 12, Day(Now()))
            Case "y", "yyyy"
                ' The yearly range ends on December 31 seven years after the current year, so it
                ' spans from N-2 to N+7.
                dte = DateSerial(Year(Now()) + 7, 12, 31)
        End Select

        SmartFillDefaultEndDate = dte
    End Function


End Module
