Imports DMVBLibB = DMVBLibB_NET.mVBLibB

Namespace DMPresLinkPPT
Friend Class diDMVBLib
    Inherits EvtaTra.DisposableBase

    ''' <summary>
    ''' Of these fields, only gPublic is used here, to unregister the product on disposal.
    ''' </summary>
    Private gPublic As DMVBLibB.iVBLibPublic2
    Private gApp As DMVBLibB.iApp
    Private gConst As DMVBLibB.iVBLibConst
    Private gConst2 As DMVBLibB.iVBLibConst2
    Private gDate As DMVBLibB.iDate
    Private gDate2 As DMVBLibB.iDate2
    Private gDocProp As DMVBLibB.iDocProp
    Private gFile As DMVBLibB.iFile
    Private gGUID As DMVBLibB.iGUID
    Private gProduct As DMVBLibB.iVBLibProduct
    Private gProduct2 As DMVBLibB.iVBLibProduct2
    Private gHTTP As DMVBLibB.iHTTP
    Private gRegistry As DMVBLibB.iRegistry
    Private gScreen As DMVBLibB.iScreen
    Private gSort As DMVBLibB.iSort
    Private gFileLocations As DMVBLibB.iFileLocations

    Private gSort2 As DMVBLibB.iSort2
    Private gString As DMVBLibB.iString
    Private gStdUnits As DMVBLibB.iStdUnits
    Private gWinAPI As DMVBLibB.iWinAPI
    Private gXML As DMVBLibB.iXML

    ''' <summary>
    ''' Errors, including gPublic never having been set, are swallowed so disposal never throws.
    ''' </summary>
    Protected Overrides Sub OnDispose()
        Try
            gPublic.RemoveProduct("PresLink")
        Catch
        End Try
    End Sub

End Class
End Namespace
