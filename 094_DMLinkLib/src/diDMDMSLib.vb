' Wraps one iDMSLibPublic instance made in the constructor. Create makes a new instance if the
' field is empty, then returns the result of its Init, logging any exception and reporting it as
' False. The iDMS property forwards to the wrapped instance's iDMS.
#If PreDMDMSLib = 0 Then
Imports DMDMSLib
#End If
Imports EvtaTra.Utilities

Public Class diDMDMSLib
	
	Dim _dmsLibrary As iDMSLibPublic
	
	Public Sub New()
		MyBase.New()
		
		_dmsLibrary = New iDMSLibPublic
	End Sub
	
  Public Function Create() As Boolean
    Try
      If _dmsLibrary Is Nothing Then
        Call Logger.LogDebug("Create called twice on the same instance.")
        _dmsLibrary = New iDMSLibPublic
      End If
    Catch Ex As Exception
      Call Logger.LogError("Failed to Create iDMSLibPublic.", Ex)
      Return False
    End Try
        
    If (_dmsLibrary Is Nothing) Then
        Return False
    End If
    
    Try
      Return _dmsLibrary.Init()
    Catch Ex As Exception
      Call Logger.LogError("Failed to initialize DMDMSLib.", Ex)
      Return False
    End Try
  End Function

	Public ReadOnly Property iDMS() As DMDMSLib.IDms
		Get
			iDMS = _dmsLibrary.iDMS()
		End Get
	End Property
	
End Class
