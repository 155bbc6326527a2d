' Reads the per-user MirrorServer registry value for this product and turns it into a Boolean,
' treating an empty value or any error as False.
Imports EvtaTra.Utilities

Namespace DMPresLinkPPT.TemplateManagers
Public Class TemplateSettings
    Implements ITemplateSettings

    Public Function ShouldMirrorServer() As Boolean Implements ITemplateSettings.ShouldMirrorServer
        Const settingName As String = "MirrorServer"
        Try
            Dim valStr As String = mDOM.oDMVBLib.iProduct.DMProductGetRegKeyValueStr(settingName,
                                                                             False,
                                                                             mDOM.oDMVBLib.iConst.dmProductCodeNamesPresLinkPPT,
                                                                             DMUtilities.Win.HKEY_CURRENT_USER.ToInt32)

            ' In VB this comparison is also True when valStr is Nothing, so a null value returns
            ' False too.
            If valStr = "" Then
                Return False
            End If

            Return mDOM.oDMVBLib.iString.ConvertToBool(valStr)
        Catch ex As Exception
            Logger.LogError($"There was an error retrieving the '{settingName}' setting.")
            Return False
        End Try
    End Function
End Class
End Namespace
