Imports VB = Microsoft.VisualBasic

''' <summary>
''' Hands out DMLinkLib objects, creating each on first request and keeping it in a field so later
''' calls get the same instance. On disposal it removes the "PresLink" product through the kept
''' public object.
''' </summary>
<CLSCompliant(False)> _
Friend Class diDMLinkLib
    Inherits EvtaTra.DisposableBase

    Dim gPublic As DMLinkLib.iLinkLibPublic
    Dim gConst As DMLinkLib.iLinkLibConst
    Dim gProduct As DMLinkLib.iLinkLibProduct
    Dim gTools As DMLinkLib.iTools
    
    Public Function iPublic(Optional vNew As Boolean = False) As DMLinkLib.iLinkLibPublic
        ' Passing vNew = True replaces the kept object with a new one: earlier callers still hold
        ' the old instance, while later calls get the new one.
        If vNew OrElse gPublic Is Nothing Then gPublic = New DMLinkLib.iLinkLibPublic
        Return gPublic
    End Function

    Public Function iConst(Optional vNew As Boolean = False) As DMLinkLib.iLinkLibConst
        If vNew OrElse gConst Is Nothing Then gConst = New DMLinkLib.iLinkLibConst
        Return gConst
    End Function

    ''' <summary>
    ''' Unregisters the "PresLink" product when disposed; any failure is swallowed so disposal never
    ''' throws.
    ''' </summary>
    Protected Overrides Sub OnDispose()
        Try
            gPublic.RemoveProduct("PresLink")
        Catch
        End Try
    End Sub

End Class
