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
