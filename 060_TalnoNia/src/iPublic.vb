Imports EvtaTra
Imports EvtaTra.Utilities
Imports System.ComponentModel.Composition

Public Class iPublic : Inherits EvtaTra.ProductBase

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The version and build the product was made with: the suite's, as the VB library states them
    ''' (the dispatcher hands them to the VB library when it loads the product).
    ''' </summary>
    Public ReadOnly Property dmProductVersion As String = DMVBLibB.iVBLibConst.dmProductVersion
    Public ReadOnly Property dmProductBuild As String = DMVBLibB.iVBLibConst.dmProductBuild

    ''' <summary>
    ''' Connects the product to Excel and the two libraries, as the dispatcher loads a product. rOK
    ''' is True when it may go on.
    ''' </summary>
    Public Sub NewPublic(ByRef rOK As Boolean, ByVal vApp As Microsoft.Office.Interop.Excel.Application, ByVal vVBLibPublic As DMVBLibB.iVBLibPublic, ByVal vXLLibPublic As GaldaTro.iXLLibPublic)
        rOK = False
        If vApp Is Nothing Then Exit Sub
        mDOM.HostApp = vApp
        mDOM.oDMVBLib = vVBLibPublic
        mDOM.oDMXLLib = vXLLibPublic
        rOK = True
    End Sub

    Public Function NewGlobal() As iGlobal
        Return New iGlobal
    End Function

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
