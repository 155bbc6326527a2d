' Wraps link library objects and creates three of them on construction. It exposes the messages
' and tools objects. When disposed, it removes the product registration through the public object.
Imports DMLinkLib
Imports EvtaTra

Friend Class diDMLinkLib
    Inherits DisposableBase

    Dim gPublic As DMLinkLib.iLinkLibPublic
    Dim gConst As DMLinkLib.iLinkLibConst
    Dim gProduct As DMLinkLib.iLinkLibProduct
    Dim gSettings As DMLinkLib.iSettings
    Dim gTools As DMLinkLib.iTools

    Public Sub New()
        gPublic = New DMLinkLib.iLinkLibPublic
        gConst = New DMLinkLib.iLinkLibConst
        gTools = New DMLinkLib.iTools
    End Sub

    ''' <summary>The link library's messages.</summary>
    Public ReadOnly Property iConst As DMLinkLib.iLinkLibConst
        Get
            Return gConst
        End Get
    End Property

    ''' <summary>The link library's prompts.</summary>
    Public ReadOnly Property iTools As DMLinkLib.iTools
        Get
            Return gTools
        End Get
    End Property

    Protected Overrides Sub OnDispose()
        Try
            ' Any exception from the removal is ignored, so disposal finishes.
            gPublic.RemoveProduct("PresLinkXL")
        Catch ignore As Exception
        End Try
    End Sub
End Class
