''' <summary>
''' What the last check that a document definition still locates its document found (kept with the
''' definition under the tag Fresh).
''' </summary>
Public Class InfoCheckLocate
End Class
