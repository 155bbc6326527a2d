Imports BelreVo.Interop.DMNative
Imports SDMUtilities
Imports SDMUtilities.Models
Imports SDMUtilities.Utilities
Imports SDMUtilities.DMAPI

''' <summary>
''' This stores the public interface for iLink, including public Properties and Methods.
''' </summary>
Public Class iLinkLibPublic
    Implements IStringSettingsStorage
    ''' <summary>
    ''' Members have implicit values, so None is 0 and reordering them changes the value of every
    ''' member after the moved one.
    ''' </summary>
    Public Enum dmTransferOptions
        None
        Replace
        Append
        CreateContextLink
    End Enum

    Private gParseLib As iParseLib
    Private gTools As iTools


    ''' <summary>
    ''' The library's user settings (RalroMex/SourceDocumentManager/UserSettings), as the source
    ''' document manager keeps its own in them.
    ''' </summary>
    Public Function GetSetting(key As String, Optional defaultValue As String = "") As String Implements IStringSettingsStorage.GetSetting
        Return mDom.GetBasicSetting(key, defaultValue)
    End Function

    Public Sub SetSetting(key As String, value As String) Implements IStringSettingsStorage.SetSetting
        mDom.SetBasicSetting(key, value)
    End Sub

    ''' <summary>
    ''' Takes a product (by its name) off the library's products, where it stands.
    ''' </summary>
    Public Sub RemoveProduct(vProductName As String)
        If LinkLibProducts IsNot Nothing AndAlso LinkLibProducts.Contains(vProductName) Then LinkLibProducts.Remove(vProductName)
    End Sub

    ''' <summary>
    ''' True for the document manager's PDF sources (its own PDF, or one linked by address).
    ''' </summary>
    Public Function IsSrcDocMgrPdfApp(vSourceApp As iLinkLibConst.dmSourceApp) As Boolean
        Return vSourceApp = iLinkLibConst.dmSourceApp.dmSrcPDFX OrElse vSourceApp = iLinkLibConst.dmSourceApp.dmSrcWebLink
    End Function
End Class
