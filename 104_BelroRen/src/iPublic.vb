''' <summary>
''' The product's public object, which the dispatcher (108) creates by its name and starts with
''' NewPublic, then NewGlobal; the rest comes from EvtaTra.ProductBase.
''' </summary>
Public Class iPublic : Inherits EvtaTra.ProductBase

    ''' <summary>
    ''' The version and build the product was made with: the suite's, as the VB library states them
    ''' (the dispatcher hands them to the VB library when it loads the product).
    ''' </summary>
    Public ReadOnly Property dmProductVersion As String = DMVBLibB.iVBLibConst.dmProductVersion
    Public ReadOnly Property dmProductBuild As String = DMVBLibB.iVBLibConst.dmProductBuild

    ''' <summary>
    ''' Connects the product to Excel and the two libraries. rOK is True when it may go on.
    ''' </summary>
    Public Sub NewPublic(ByRef rOK As Boolean, ByVal vApp As Microsoft.Office.Interop.Excel.Application, ByVal vVBLibPublic As DMVBLibB.iVBLibPublic, ByVal vXLLibPublic As GaldaTro.iXLLibPublic)
        rOK = False
        If vApp Is Nothing Then Exit Sub
        mDOM.HostApp = vApp
        mDOM.oDMVBLib = vVBLibPublic
        mDOM.oDMXLLib = vXLLibPublic
        If mDOM.oDMLinkLib Is Nothing Then mDOM.oDMLinkLib = New diDMLinkLib
        rOK = True
    End Sub

    Public Function NewGlobal() As iGlobal
        Return New iGlobal
    End Function

End Class
