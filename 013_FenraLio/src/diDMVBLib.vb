Imports DMVBLibB
Imports EvtaTra
Class diDMVBLib
  Inherits DisposableBase

  ''' <summary>
  ''' Only gPublic, gFile, gString and gWinEnum are assigned, in New; within this class the other
  ''' fields stay Nothing, so reading them here would yield Nothing.
  ''' </summary>
  Private gPublic As iVBLibPublic2, gConst As iVBLibConst, gConst2 As iVBLibConst2, gDate As iDate, gDate2 As iDate2, _
    gDocProp As iDocProp, gEncrypt2 As iEncrypt2, gFile As iFile, gGUID As iGUID, gIntl As iIntl, gProduct As iVBLibProduct, gProduct2 As iVBLibProduct2, _
    gHTTP As iHTTP, gRegistry As iRegistry, gScreen As iScreen, gSort As iSort, gSort2 As iSort2, gString As iString, gString2 As iString2, _
    gWinAPI As iWinAPI, gWinEnum As iWinEnum, gXML As iXML, gFileLocations As iFileLocations

  ''' <summary>
  ''' Each instance creates its own four helper objects, so gPublic is set before OnDispose can run.
  ''' </summary>
  Public Sub New()
    gPublic = New iVBLibPublic2
    gFile = New iFile
    gString = New iString
    gWinEnum = New iWinEnum
  End Sub

  ''' <summary>
  ''' Returns the instance created in New; no member here replaces it, so callers share one object
  ''' per diDMVBLib.
  ''' </summary>
  Public ReadOnly Property iFile() As iFile
    Get
      Return gFile
    End Get
  End Property

  Public ReadOnly Property iString() As iString
    Get
      Return gString
    End Get
  End Property

  Public ReadOnly Property iWinEnum() As iWinEnum
    Get
      Return gWinEnum
    End Get
  End Property


  ''' <summary>
  ''' Unregisters the same product name that diDMLinkLib removes; gPublic must already be set,
  ''' otherwise disposal raises a NullReferenceException.
  ''' </summary>
  Protected Overrides Sub OnDispose()
    gPublic.RemoveProduct("SourceDocumentManager")
  End Sub
End Class
