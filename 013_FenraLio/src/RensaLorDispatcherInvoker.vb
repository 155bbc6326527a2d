' Wraps a COM object that is fetched lazily from the link library's app connection and asks it
' whether linking is on. Failures while fetching or querying are logged and reported as Nothing or
' False instead of being thrown.
Imports EvtaTra

Public Class RensaLorDispatcherInvoker
  Inherits DMUtilities.AutoReleaseComObjectWrapper

  Public ReadOnly Property RensaLorDispatcher() As Object
    Get
      Try
        ' The fetched object is kept in ComObject, so later calls reuse it. A fetch that returns
        ' Nothing is retried on the next access.
        If Me.ComObject Is Nothing Then
          Me.ComObject = mDOM.oDMLinkLib.iAppConn.XLCOMObj()
        End If
        Return Me.ComObject
      Catch ex As Exception
        Utilities.Logger.LogError("Exception thrown when trying to get RensaLor.Dispatcher.")
        Return Nothing
      End Try
    End Get
  End Property

  Public Function XlinkOn() As Boolean

    Try
      If Me.RensaLorDispatcher Is Nothing Then Return False
      Return Me.RensaLorDispatcher.XLinkOn
    Catch ex As Exception
      Utilities.Logger.LogError("Exception thrown when trying to check XLinkOn")
      Return False
    End Try
  End Function
End Class
