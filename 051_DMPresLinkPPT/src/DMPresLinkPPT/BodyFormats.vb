' Gives appendix and body shapes their own format holders built on ToCShapeFormatsBase; each
' constructor only passes its arguments on to a LoadFromShape overload.
Imports DMLinkLib

Namespace DMPresLinkPPT
Partial Public Class AppendixFormats
    Inherits ToCShapeFormatsBase

    ''' <summary>
    ''' rBuffer is ByRef, so LoadFromShape can hand a value back through the caller's variable.
    ''' </summary>
    Public Sub New(vAppendix As Microsoft.Office.Interop.PowerPoint.Shape, vBody As Microsoft.Office.Interop.PowerPoint.Shape, ByRef rBuffer As Integer)
        LoadFromShape(vAppendix, vBody, rBuffer)
    End Sub
End Class

Partial Public Class BodyFormats
    Inherits ToCShapeFormatsBase

    Public Sub New(vBody As Microsoft.Office.Interop.PowerPoint.Shape, vTempTOCSlide As Microsoft.Office.Interop.PowerPoint.Slide, vListAllPages As Boolean)
        LoadFromShape(vBody, vTempTOCSlide, vListAllPages)
    End Sub
End Class
End Namespace
