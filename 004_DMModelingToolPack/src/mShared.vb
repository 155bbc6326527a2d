''' <summary>
''' The product's shared state: Excel and the two libraries, set by iPublic.NewPublic when the
''' dispatcher (108) loads the product, and let go by Terminate when it is disposed.
''' </summary>
Module mShared
    Public HostApp As Microsoft.Office.Interop.Excel.Application
    Public oDMVBLib As DMVBLibB.iVBLibPublic
    Public oDMXLLib As GaldaTro.iXLLibPublic

    Public Sub Terminate()
        HostApp = Nothing
        oDMVBLib = Nothing
        oDMXLLib = Nothing
    End Sub
End Module
