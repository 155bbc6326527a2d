Imports DMXLLibB.DMXLLibB
Imports DMI = DMInterfaces
''' ----------------------------------------------------------------------------
''' Project	 : DMModelingToolPack_NET
''' Class	 : iPublic
''' 
''' ----------------------------------------------------------------------------
''' <summary>
''' Class representing the top-level Add-In object
''' </summary>
''' <remarks>
''' </remarks>
''' ----------------------------------------------------------------------------
Public Class iPublic
    Inherits EvtaTra.ProductBase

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
        mShared.HostApp = vApp
        mShared.oDMVBLib = vVBLibPublic
        mShared.oDMXLLib = vXLLibPublic
        rOK = True
    End Sub

    Public Function NewGlobal() As iGlobal
        Return New iGlobal
    End Function

    ''' <summary>
    ''' ProductBase dispose hook; it never throws, because every error from Terminate is caught.
    ''' </summary>
    Protected Overrides Sub OnDispose()
        ''''' CLEAN-UP 
        ''''' REMOVE SHARED INSTANCE, IF AN
        ''''' INSTANCE OF THE SHARED CLASS EXITS
        ''''' WHEN IT SHOULD NOT, THIS CAN BLOCK
        ''''' THE ADD-IN FROM PROPERLY SHUTTING-DOWN
        ''''' AND RELEASING ITS MEMORY THIS IS THE LAST
        ''''' POINT OF CONTACT WE ALLOW FOR THIS FOR SO
        ''''' WE ALSO PROTECT AGAINST ERRORS
        Try    ' LAST CHANCE TO CATCH STRAY PROCESSES
            ' If mShared is Nothing, the resulting error is also swallowed, so a failed shutdown
            ' leaves no trace.
            mShared.Terminate()
        Catch
        End Try
    End Sub
End Class
