Imports VB = Microsoft.VisualBasic

<CLSCompliant(False)> _
Friend Class diDMVBLib
    Inherits EvtaTra.DisposableBase

    Dim gPublic As DMVBLibB.iVBLibPublic2
    Dim gApp As DMVBLibB.iApp
    Dim gConst As DMVBLibB.iVBLibConst
    Dim gConst2 As DMVBLibB.iVBLibConst2
    Dim gDate As DMVBLibB.iDate
    Dim gDate2 As DMVBLibB.iDate2
    Dim gDocProp As DMVBLibB.iDocProp
    Dim gFile As DMVBLibB.iFile
    Dim gGUID As DMVBLibB.iGUID
    Dim gProduct As DMVBLibB.iVBLibProduct
    Dim gProduct2 As DMVBLibB.iVBLibProduct2
    Dim gHTTP As DMVBLibB.iHTTP
    Dim gRegistry As DMVBLibB.iRegistry
    Dim gScreen As DMVBLibB.iScreen
    Dim gSort As DMVBLibB.iSort
    Dim gSort2 As DMVBLibB.iSort2
    Dim gString As DMVBLibB.iString
    Dim gStdUnits As DMVBLibB.iStdUnits
    Dim gWinAPI As DMVBLibB.iWinAPI
    Dim gXML As DMVBLibB.iXML
    Dim gFileLocations As DMVBLibB.iFileLocations

    Protected Overrides Sub OnDispose()
        Try
            ' Removes the same "PresLink" product name that diDMLinkLib uses. If gPublic was never
            ' assigned, the call fails and the bare Catch absorbs it, so disposal never throws.
            gPublic.RemoveProduct("PresLink")
        Catch
        End Try
    End Sub

End Class
