Option Explicit On

Imports Word = Microsoft.Office.Interop.Word

''' <summary>
''' The document's version (the Manage Version window's): its text, whether it shows and whether
''' on all pages, kept as the document's variable dmPropVersion.
''' </summary>
Partial Friend Module mWordLink

    ''' <summary>The document's version; Nothing when it has none.</summary>
    Public Function DocVersion(ByVal vDoc As Word.Document) As XElement
        Dim lXML As String = GetVar(vDoc, mConst.dmPropVersion)
        Return If(lXML = "", Nothing, XElement.Parse(lXML))
    End Function

    Public Sub SetDocVersion(ByVal vDoc As Word.Document, ByVal vText As String, ByVal vVisible As Boolean, ByVal vAllPages As Boolean)
        SetVar(vDoc, mConst.dmPropVersion, New XElement("Version", New XAttribute("Visible", vVisible), New XAttribute("AllPages", vAllPages), vText).ToString(SaveOptions.DisableFormatting))
    End Sub

End Module
