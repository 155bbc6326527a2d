''' <summary>
''' The library's link to the VB library, made on first use.
''' </summary>
Friend Module mDMSLib
    Friend oDMVBLib As New diDMVBLib
End Module
