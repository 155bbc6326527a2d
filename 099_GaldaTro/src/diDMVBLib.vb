Public Class diDMVBLib

    'Modules
    Dim gPublic As DMVBLibB.iVBLibPublic2
    ''' <summary>
    ''' Fields declared with Dim are private to this class. None of them is assigned in this
    ''' class.
    ''' </summary>
    Dim gConst As DMVBLibB.iVBLibConst
    Dim gConst2 As DMVBLibB.iVBLibConst2
    Dim gDocProp As DMVBLibB.iDocProp
    Dim gFile As DMVBLibB.iFile
    Dim gGUID As DMVBLibB.iGUID
    Dim gHotKeys As DMVBLibB.iHotKeys
    Dim gProduct As DMVBLibB.iVBLibProduct
    Dim gScreen As DMVBLibB.iScreen
    Dim gSort As DMVBLibB.iSort
    Dim gSort2 As DMVBLibB.iSort2
    Dim gStdUnits As DMVBLibB.iStdUnits
    Dim gString As DMVBLibB.iString
    Dim gString2 As DMVBLibB.iString2
    Dim gWinAPI As DMVBLibB.iWinAPI
    Dim gXML As DMVBLibB.iXML
    Dim gFilelocations As DMVBLibB.iFileLocations

End Class
