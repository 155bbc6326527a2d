' Models a template file under a MetaData folder. Its download decision uses only the shared
' timestamp check and skips TemplateFile's theme and image folder rules.
Namespace DMPresLinkPPT.TemplateManagers.TemplateFiles
Public Class TemplateMetadataFile
    Inherits TemplateFileBase

    Public Sub New(ByVal clientPath As String, ByVal clientLastModified As DateTime?, ByVal existsInClient As Boolean)
        MyBase.New(clientPath, clientLastModified, existsInClient)
    End Sub

    Public Overrides Function ShouldDownloadFromServer(ByVal serverLastModified As Date) As Boolean
        Return Me.ShouldDownloadFile(serverLastModified)
    End Function
End Class
End Namespace
