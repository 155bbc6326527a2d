' State that the whole library shares, plus settings wrappers. NewPublic creates the product
' collection and sets the loaded flag. Every LoadFromXMLStr clears and reuses the single XML
' reader inside oDMVBLib, so one load must finish before another starts.
Imports System.Runtime.InteropServices
Imports BelreVo.Interop.DMNative
Imports mshtml
Imports SDMUtilities
Imports Microsoft.Win32

Friend Module mDom

    Public HostApp As Object
    Public LinkLibProducts As Microsoft.VisualBasic.Collection
    Public LinkLibLoaded As Boolean
    ''' <summary>
    ''' Created with the module. The other objects here stay Nothing until something assigns them.
    ''' </summary>
    Public oDMVBLib As New diDMVBLib
    Public oDMDMSLib As DMLinkLib.diDMDMSLib
    Public oAppConn As iAppConn
    Public oLocation As iLocation
    Public oParseLib As iParseLib
    Public IsDmsLibInitialized As Boolean
    Public IgnoreAltPath As Boolean


#Region " Settings "

    ''' <summary>Wrap the call to the CommonBase for backwards compatibility.</summary>
    Public Function GetBasicSetting(vName As String, _
            Optional vFactoryDefault As String = "") As String
        ' Reads and writes both go to the same UserSettings section of the online settings.
        ' iLinkLibPublic's properties and iParseLib's symbol lists therefore share one set of
        ' keys.
        Return CType(Utilities.SettingsWrapper.Online, Utilities.BaseSettings).GetStringValue("RalroMex/SourceDocumentManager/UserSettings", vName, vFactoryDefault)
    End Function

    ''' <summary>
    ''' Wrap the call to the CommonBase for backwards compatibility.
    ''' </summary>
    ''' <param name="vName"></param>
    ''' <param name="vValue"></param>
    ''' <remarks></remarks>
    Public Sub SetBasicSetting(vName As String, vValue As String)
        CType(Utilities.SettingsWrapper.Online, Utilities.BaseSettings).SetStringValue("RalroMex/SourceDocumentManager/UserSettings", vName, vValue)
    End Sub

#End Region

#Region "Debug Tools"

    ''' <summary>
    ''' Shows hidden characters: a space becomes "^", and any other code below 33 or above 126 is
    ''' written as "{code}" followed by the character. Example: "a b" becomes "a^b".
    ''' </summary>
    Public Function DEBUG_ANSI_OUT(vIn As String)
        Dim vTestChar As String = "", t As String = "", vAsc As Integer
        For int1 As Short = 1 To Len(vIn)
            vTestChar = Mid(vIn, int1, 1)
            vAsc = AscW(vTestChar)
            Select Case vAsc
                Case 32 : vTestChar = "^"
                Case Is < 33, Is > 126 : vTestChar = "{" & AscW(vTestChar) & "}" & vTestChar
            End Select
            t = t & vTestChar
        Next
        DEBUG_ANSI_OUT = t
    End Function

#End Region

End Module
