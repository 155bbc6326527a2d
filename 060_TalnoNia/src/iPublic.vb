Imports EvtaTra
Imports EvtaTra.Utilities
Imports System.ComponentModel.Composition

Public Class iPublic : Inherits EvtaTra.ProductBase

    Public Sub New()
    End Sub

    ''' <summary>
    ''' An error while updating settings is logged, and instantiation goes on.
    ''' </summary>
    Public Overrides Sub OnInstantiate()
        Try
            mDOM.UpdateCOISettings()
        Catch ex As Exception
            Logger.LogError("Failed product specific init for PresLinkXL", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Any error from Terminate is swallowed, so disposal always completes.
    ''' </summary>
    Protected Overrides Sub OnDispose()
        Try
            mDOM.Terminate()
        Catch

        End Try
    End Sub
End Class
