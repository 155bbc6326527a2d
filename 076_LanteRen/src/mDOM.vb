Option Strict On
Option Explicit On

Imports DMDMSLib
Imports BelreVo.Interop.CoiDirector
Imports dtc = DMVBLibB.AtlasTimeConstants
Imports dmMeta = DMVBLibB.AtlasMetaDataConstants
Imports DMUtilities.Win
Imports System.Runtime.InteropServices
Imports Word = Microsoft.Office.Interop.Word

''' <summary>
''' Shared state for the whole add-in; each member is a single copy, so every caller reads and
''' overwrites the same value.
''' </summary>
Friend Module mDOM

    Public SuspendEvents As Boolean

#Region " Copy Vars "
    ''' <summary>
    ''' State of the last copy or cut, kept between calls in these shared fields; DidCut separates a
    ''' cut from a copy.
    ''' </summary>
    Public CopyFromDocName As String
    Public CopyFromUIDs As Collection
    Public CopyFromOffsets As Collection
    Public DidCut As Boolean
    Public CopyFromShapes As DMVBLibB.iCollection
    Public CopyFromRange As Word.Range
    Public CopyFromContents As String
    Public CopyFromLen As Integer
#End Region

#Region " Dev Props "

    Public HostApp As Word.Application
    Public WordHolder As cWord

    ' for switching between the full version and the table version ... 
    ' ** must be also manually adjusted in References **
    Public oDMVBLib As diDMVBLib
    Public oDMLinkLib As diDMLinkLib
    Public oDMDMSLib As DMLinkLib.diDMDMSLib
    Public oGlobal As iGlobal
    Public oWinAPI As DMVBLibB.iWinAPI

#End Region

    Public IsDmsLibInitialized As Boolean

    ' *****************************************************
    ' For the search selector UI
    ' *****************************************************
    Public bCancel As Boolean

    Public CapitalizeHeaders As Boolean
    Public PlaceNumberFormats As Boolean
    Public ReformatNegatives As Boolean
    Public IndentRowHeaders As Boolean
    Public WarnAboutErrors As Boolean
    Public CheckSpelling As Boolean

    ''' <summary>
    ''' Typed As Object, so with Option Strict on, callers must cast to the type noted beside each
    ''' one before using its members.
    ''' </summary>
    Public Prepositions As Object 'Collection
    Public Companies As Object 'Collection
    Public NumberFormatsBefore As Object 'ArrayList
    Public NumberFormatsAfter As Object 'ArrayList
    Public WrapErrorCells As Boolean
    Public ErrorMessages As Object 'ArrayList

    ' ************************************************************************
    ' used by the hotkey menu action handler to track down a crash
    ' ************************************************************************
    Public HotKeyHook As IntPtr
    Public SettingsMgr As Object

    ''' <summary>
    ''' Held in a module field for the life of the add-in; a delegate handed to native code must
    ''' stay referenced, or the garbage collector can free it while the hook still points at it.
    ''' </summary>
    Private HotKeyHookDelegate As ListenerCallback =
        Function(a0 As Integer, a1 As Integer, a2 As Integer) KeyListener(a0, CType(a1, IntPtr), CType(a2, IntPtr))

    ''' <summary>
    ''' Looked up on every call, not cached.
    ''' </summary>
    Public Function WordHWnd() As IntPtr
        Return DMVBLibB.iApp.FindWindowByApp(HostApp)
    End Function

    ''' <summary>The Excel add-in's handler, in the Excel that runs (mXLA).</summary>
    Public Function CallXL(ByVal vStartXL As Boolean) As Object
        Return mXLA.CallXLHandler(vStartXL)
    End Function

    ''' <summary>The COI library of the Visual Basic add-ins, through which events go to the director.</summary>
    Public Function DMCoiCom() As Global.DMCoiCom.DMCoiLib
        Return Global.DMCoiCom.Globals.CoiLib
    End Function

End Module
