'**************************************************************************************
'* Use the locale independent functions (LCID removed as a parameter) for
'* the following WinAPI functions:
'*   CompareString -> CompareStringEx
'*   ConvertDefaultLocale -> removed
'*   EnumCalendarInfo -> EnumCalendarInfoEx
'*   EnumDateFormats -> EnumDateFormatsEx
'*   EnumSystemCodePages -> removed
'*   EnumSystemLanguageGroups -> removed
'*   EnumSystemLocales -> removed
'*   EnumTimeFormats -> EnumTimeFormatsEx
'*   EnumUILanguages -> EnumUILanguagesEx
'*   ExpandEnvironmentStrings -> ExpandEnvironmentStringsEx
'*   FormatMessage -> FormatMessageEx
'*   GetCalendarInfo -> GetCalendarInfoEx
'*   GetCurrencyFormat -> GetCurrencyFormatEx
'*   GetDateFormat -> GetDateFormatEx
'*   GetFileVersionInfo -> GetFileVersionInfoEx
'*   GetLocaleInfo -> GetLocaleInfoEx
'*   GetNumberFormat -> GetNumberFormatEx
'*   GetOEMCP -> removed
'*   GetStringTypeEx -> removed
'*   GetStringTypeW -> GetStringTypeExW
'*   GetSystemDefaultLangID -> GetSystemDefaultLocaleName
'*   GetSystemDefaultUILanguage -> GetSystemPreferedUILanguages
'*   GetThreadLocale -> removed
'*   GetTimeFormat -> GetTimeFormatEx
'*   GetUserDefaultLangID -> GetUserDefaultLocaleName
'*   GetUserDefaultUILanguage -> GetUserPreferedUILanguages
'*   IsValidCodePage -> removed
'*   IsValidLanguageGroup -> removed
'*   IsValidLocale -> IsValidLocaleName
'*   IsValidLocaleExt -> removed
'*   SetLocaleInfo -> removed
'*   SetThreadUILanguage -> SetThreadPreferredUILanguages
'*   VerLanguageName -> VerLanguageNameW
'*
'* Also, consolidated similar functions into one, which are listed below as
'* ex (replacement) <- old (replaced):
'*   WideCharToMultiByteEx <- WideCharToMultiByteWin2K, WideCharToMultiByteXP, WideCharToMultiByteVista
'*   LCMapStringEx <- LCMapStringWinXP, LCMapStringVista
'*   GetFileVersionInfoEx <- GetFileVersionInfoWOVersionInfoSize
'*   GetFileVersionInfoSizeEx <- GetFileVersionInfoWOLPDWORD
'*
'* Functions that are orphaned (we don't seem to be using these) include:
'*   WideCharToMultiByteXP
'*   LCMapStringVista (these would have been needed with the removal of LCID)
'*   GetFileVersionInfoWOVersionInfoSize
'*   GetFileVersionInfoWOLPDWORD (unneeded because we're not using the type options)
'*   GetStringTypeEx (removed)
'*
'* Decided to avoid making the user interface language changes:
'*   SetThreadUILanguage (should be implemented because we set the culture)
'*   SetThreadPreferredUILanguages (should be implemented because we set the culture)
'**************************************************************************************
Option Explicit On

Imports System.Globalization
Imports System.Text
Imports EvtaTra.Utilities
Imports DMVBLibB_NET
Imports DMUtilities.Win

Module mIntl

#Region "Common locale strings"
    ' We use "en-US", which is referred to as the Language-Country locale 
    ' Name (ex. "en-US") and compatible with RFC 4646.

    Public Const dmLocaleNameUSA = "en-US"
    
#End Region
    
#Region "Module-level variables"

    Private gOverrideActive As Boolean
    Private gSavedCulture As CultureInfo

    ' Attempt to set culture to en-US if that locale is already used
    ' (as opposed to the more common scenario of forcing it to en-US).
    Private gWasAlreadyInUsMode As Boolean
    
#End Region

#Region "Methods"
    ''' <summary>
    ''' Changes the culture of the calling thread only; other threads keep theirs. The culture is
    ''' applied before logging, so it stays changed even if the log call throws.
    ''' </summary>
    Private Sub ChangeAndLogCulture(ByVal vCultureInfo As CultureInfo)
    
        System.Threading.Thread.CurrentThread.CurrentCulture = vCultureInfo
        
        Dim lCultureName As String
        lCultureName = "*unknown*"
        
        lCultureName = vCultureInfo.Name
        Logger.LogDebug($"[{Process.GetCurrentProcess.MainModule.ModuleName}] Setting culture: {lCultureName}")

        Return
        
    End Sub
    
    ''' <summary>
    ''' Exact match on the name, so only "en-US" counts, not a neutral "en" or another English
    ''' region.
    ''' </summary>
    Private ReadOnly Property IAmUS As Boolean
        Get
            Return System.Threading.Thread.CurrentThread.CurrentCulture.Name = dmLocaleNameUSA
        End Get
    End Property
    
#Region "Helpers"
    ''' <summary>
    ''' Returns "" after logging when the API call fails, so callers must handle an empty name.
    ''' </summary>
    Private Function GetUserDefaultLocaleName() As String
        
        Dim vResult As String

        ' Allocate the buffer, the size of which requires a cchData value (85)
        ' from LOCALE_NAME_MAX_LENGTH.
        Dim ownerName As New StringBuilder(85)
        If DMUtilities.Win.GetUserDefaultLocaleName(ownerName, 85) = 0 Then
            Logger.LogError("Error retrieving locale name: " & WinApiErrorInfo)
            vResult = ""
        Else
            vResult = ownerName.ToString
        End If
        
        GetUserDefaultLocaleName = vResult
        
    End Function

    ''' <summary>
    ''' The buffer holds 500 characters. An item that needs more space makes GetLocaleInfoEx return
    ''' 0, which is logged and returned as "".
    ''' </summary>
    Private Function GetLocaleInfo(ByVal localeName As String, ByVal itemToGet As Integer) As String
    
        Dim vBuff As StringBuilder
        vBuff = New StringBuilder(500)
        
        Dim vResult As String
        
        If GetLocaleInfoEx(localeName, itemToGet, vBuff, 500) = 0 Then
            Logger.LogError(String.Format("Error retrieving locale info. Item = {0}, {1}", itemToGet, WinApiErrorInfo))
            vResult = ""
        Else
            vResult = vBuff.ToString
        End If
        
        GetLocaleInfo = vResult
        
    End Function

#End Region

#End Region

    ''' <summary>
    ''' Switches the thread to the US culture; rCurrentSetting gets the culture it had.
    ''' </summary>
    Public Function ApplyUSALocales2(ByRef rCurrentSetting As Object) As Boolean
        rCurrentSetting = System.Threading.Thread.CurrentThread.CurrentCulture
        gWasAlreadyInUsMode = IAmUS
        If Not gWasAlreadyInUsMode Then ChangeAndLogCulture(New CultureInfo(dmLocaleNameUSA))
        gOverrideActive = True
        Return True
    End Function

    ''' <summary>
    ''' Gives the thread back the culture that ApplyUSALocales2 replaced (vSavedSetting).
    ''' </summary>
    Public Sub ReApplyRegionalLocales2(ByVal vSavedSetting As Object)
        Dim culture = TryCast(vSavedSetting, CultureInfo)
        If culture IsNot Nothing AndAlso culture.Name <> System.Threading.Thread.CurrentThread.CurrentCulture.Name Then ChangeAndLogCulture(culture)
        gOverrideActive = False
    End Sub
End Module
