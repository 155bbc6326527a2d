Imports System.IO
Imports DMUtilities
Imports BelreVo.Interop.DMNative
Imports SDMUtilities
Imports SDMUtilities.Utilities

''' <summary>
''' This class stores the information for a source/destination document/location
''' </summary>
Partial Public Class iSource
    ''' <summary>The application in which Source exists</summary>
    Public SourceApp As iLinkLibConst.dmSourceApp
    Public DocDefn As iDocDefn
    Public LMSteps As Microsoft.VisualBasic.Collection
    ''' <summary>
    ''' The public field and the Context property hold the same value, so setting either changes
    ''' what the other returns.
    ''' </summary>
    Public _context As String
    Public SyvarelUrl As String
    Public LocateResult As iLinkLibConst.dmLocateResult

    ''' <summary> the fresh value SDM retrieved from document</summary>
    Private Property gUpdateValue As Object

#Region " SourceSup "
    ''' <summary>
    ''' Storing the original LinkValue or LastValue from Excel. This is used to
    ''' be compared with the fresh value to determine if the LastValue in XL
    ''' should be auto overwritten or not. When we don't have a LastValue,
    ''' we will pop up a dialog for the user to decide whether to Simply
    ''' Update the LastValue or Create a New Link
    ''' </summary>
    ''' <remarks></remarks>
    Private gLastValue As Object

#End Region

#Region " XML Constants "
    Private Const gcSource As String = "Src"
    Private Const gcSourceApp As String = "App"
    Private Const gcSourceSyvarel As String = "Syvarel"
    Private Const gcLMSteps As String = "Stps"
    Private Const gcContext As String = "Ctxt"
    ''' <summary>
    ''' These short tag names are what the stored XML contains, so renaming one stops earlier XML
    ''' from matching.
    ''' </summary>
    Private Const gcUpdateValue As String = "Val"
    Private Const gcLastValue As String = "Old"

    Private Const gcCreateUser As String = "CrtBy"

    Private Const gcCreateTime As String = "CrtOn"

    Private Const gcUpdateUser As String = "UpdBy"

    Private Const gcUpdateTime As String = "UpdOn"
#End Region

    ''' <summary>
    ''' Both are created here, so LMSteps and DocDefn are never Nothing on a new instance.
    ''' </summary>
    Public Sub New()
        Me.LMSteps = New Microsoft.VisualBasic.Collection
        DocDefn = New iDocDefn
    End Sub

    ''' <summary>
    ''' version descriptor for PDF documents
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum PdfVersions
        Foxit
        Pdfium
    End Enum

    ''' <summary>
    ''' Store the Page Number for fdpdf source
    ''' </summary>
    ''' <remarks></remarks>
    Private gPDFPageNumber As Integer

    Private gRectRotation As Integer
    Private gRectTop As Integer
    Private gRectBottom As Integer
    Private gRectLeft As Integer
    Private gRectRight As Integer

    Private gCreateUser As String


    Private gCreateTime As Date


    Private gUpdateUser As String

    Private gUpdateTime As Date


    ''' <summary>When the link to the source was made, and last updated (as stored).</summary>
    Public ReadOnly Property CreateTime() As Date
        Get
            Return gCreateTime
        End Get
    End Property

    Public ReadOnly Property UpdateTime() As Date
        Get
            Return gUpdateTime
        End Get
    End Property

    ''' <summary>
    ''' The fresh value the document gave for the source (vRefresh: as the last update left it).
    ''' </summary>
    ''' Setting it stores the text as a number where vAttemptNumeric and it parses in
    ''' vCultureForParsing (with vOnlyNumeric, text that does not parse is not kept), with who
    ''' updated it and when.
    Public Property UpdateValue(Optional vAttemptNumeric As Boolean = False, Optional vOnlyNumeric As Boolean = False, Optional vUpdateUser As String = "", Optional vUpdateTime As Date = Nothing, Optional vCultureForParsing As Globalization.CultureInfo = Nothing) As Object
        Get
            Return gUpdateValue
        End Get
        Set(value As Object)
            Dim lNumber As Double
            Dim lText As String = If(value Is Nothing, "", value.ToString())
            If vAttemptNumeric AndAlso Double.TryParse(lText, Globalization.NumberStyles.Any, If(vCultureForParsing, Globalization.CultureInfo.CurrentCulture), lNumber) Then
                gUpdateValue = lNumber
            Else
                gUpdateValue = If(vOnlyNumeric, Nothing, value)
            End If
            gUpdateUser = vUpdateUser
            gUpdateTime = vUpdateTime
        End Set
    End Property

    ''' <summary>The PDF page of the source (0 is the first page).</summary>
    Public Property PDFPageNumber() As Integer
        Get
            Return gPDFPageNumber
        End Get
        Set(value As Integer)
            gPDFPageNumber = value
        End Set
    End Property

    Public Property PDFVersion() As PdfVersions
        Get
            Return CType(gPDFVersion, PdfVersions)
        End Get
        Set(value As PdfVersions)
            gPDFVersion = value
        End Set
    End Property

    Public Property PDFSelectionMode() As SelectionMode
        Get
            Return ConvertToSelectionMode(gPDFSelectionMode)
        End Get
        Set(value As SelectionMode)
            gPDFSelectionMode = value
        End Set
    End Property

    ''' <summary>The selection's rectangle on the PDF page, and the page's rotation.</summary>
    Public Property PDFRectLeft() As Integer
        Get
            Return gRectLeft
        End Get
        Set(value As Integer)
            gRectLeft = value
        End Set
    End Property

    Public Property PDFRectTop() As Integer
        Get
            Return gRectTop
        End Get
        Set(value As Integer)
            gRectTop = value
        End Set
    End Property

    Public Property PDFRectRight() As Integer
        Get
            Return gRectRight
        End Get
        Set(value As Integer)
            gRectRight = value
        End Set
    End Property

    Public Property PDFRectBottom() As Integer
        Get
            Return gRectBottom
        End Get
        Set(value As Integer)
            gRectBottom = value
        End Set
    End Property

    Public Property PDFRectRotation() As Integer
        Get
            Return gRectRotation
        End Get
        Set(value As Integer)
            gRectRotation = value
        End Set
    End Property

    Public Property Context() As String
        Get
            Context = _context
        End Get
        Set(vContext As String)
            _context = vContext
        End Set
    End Property

    Private Const gcPDFPageNumber As String = "PDFPageNumber"
    Private Const gcRectRotation As String = "PDFRectRotation"
    Private Const gcRectTop As String = "PDFRectTop"
    Private Const gcRectBottom As String = "PDFRectBottom"
    Private Const gcRectLeft As String = "PDFRectLeft"
    Private Const gcRectRight As String = "PDFRectRight"
    Private Const gcPDFVersion As String = "PDFVersion"
    Private Const gcPDFSelectionMode As String = "PDFSelectionMode"

    Private gPDFVersion As Integer '  Store the version of pdf used to generate the link.
    Private gPDFSelectionMode As Integer ' Textual selection mode for fdpdf sources.

    ''' <summary>
    ''' Block is 0, so it is also the value of an unset field.
    ''' </summary>
    Public Enum SelectionMode
        ''' <summary>
        ''' Block selection (the default mode)
        ''' </summary>
        ''' <remarks></remarks>
        Block
        ''' <summary>
        ''' Flowing selection
        ''' </summary>
        ''' <remarks></remarks>
        Flowing
        WordSelection = Block
        FreeSelection = Flowing
    End Enum

    ''' <summary>
    ''' Integers that match no member fall back to Block. For example, 1 gives Flowing and 5 gives
    ''' Block.
    ''' </summary>
    Private Function ConvertToSelectionMode(value As Integer) As SelectionMode
        If [Enum].IsDefined(GetType(SelectionMode), value) Then Return value

        Return SelectionMode.Block
    End Function

    Public Function LoadFromXMLStr(Optional vXML As String = "", Optional vFileFullName As String = "") As Boolean
		' Any runtime error, including a missing file, returns False.
		On Error GoTo LoadFromXMLStrErr        ' File does not exist?  
		oDMVBLib.iXML.ClearAll()
		If oDMVBLib.iXML.GetTopXMLNode(vFileFullName, vXML, dmXMLVersionLinkLib) _
			Is Nothing Then
			GoTo LoadFromXMLStrErr
		Else
			' Selects the Src element on the shared reader before LoadFromXMLNode reads it.
			oDMVBLib.iXML.WNode(gcSource)
			If LoadFromXMLNode(oDMVBLib.iXML.oNode) Then LoadFromXMLStr = True : GoTo LoadFromXMLStrExit
		End If

LoadFromXMLStrErr:
		LoadFromXMLStr = False
LoadFromXMLStrExit:
	End Function


    ''' <summary>
    ''' Reads the source (the Src element: its application, Syvarel address and context, the
    ''' value it gave last and before, its document definition and its steps under Stps).
    ''' </summary>
    Public Function LoadFromXMLNode(ByVal vNode As System.Xml.Linq.XElement) As Boolean
        If vNode Is Nothing Then Return False
        Dim xml = oDMVBLib.iXML
        SourceApp = CType(CInt(Val(xml.GAttr(gcSourceApp, vNode))), iLinkLibConst.dmSourceApp)
        SyvarelUrl = xml.GAttr(gcSourceSyvarel, vNode)
        _context = xml.GAttr(gcContext, vNode)
        Date.TryParse(xml.GAttr(gcCreateTime, vNode), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, gCreateTime)
        Date.TryParse(xml.GAttr(gcUpdateTime, vNode), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, gUpdateTime)
        gUpdateValue = xml.GAttr(gcUpdateValue, vNode)
        gLastValue = xml.GAttr(gcLastValue, vNode)
        gPDFPageNumber = CInt(Val(xml.GAttr(gcPDFPageNumber, vNode)))
        Dim docDefnNode = vNode.Element(iDocDefn.gcDocDefn)
        If docDefnNode IsNot Nothing Then
            DocDefn = New iDocDefn
            If Not DocDefn.LoadFromXMLNode(docDefnNode) Then Return False
        End If
        LMSteps = New Microsoft.VisualBasic.Collection
        Dim steps = vNode.Element(gcLMSteps)
        If steps IsNot Nothing Then
            For Each stepNode In steps.Elements()
                Dim lStep As New iStep
                If lStep.LoadFromXMLNode(stepNode) Then LMSteps.Add(lStep)
            Next
        End If
        Return True
    End Function

    ''' <summary>Adds a step to the ones that lead to the source.</summary>
    Public Sub AddLMStep(ByVal vStep As iStep)
        LMSteps.Add(vStep)
    End Sub

    ''' <summary>
    ''' The source as the XML that NewSourceFromXML reads back (its Src element in a DMLinkLib
    ''' document). The text is not encrypted: no key is applied on either side.
    ''' </summary>
    Public Function EncryptedXML(Optional vKey As String = "", Optional vUnicodeReadable As Boolean = False) As String
        Dim lSteps As New System.Xml.Linq.XElement(gcLMSteps)
        For Each lStep As iStep In LMSteps
            lSteps.Add(lStep.ToXMLNode())
        Next
        Dim lNode As New System.Xml.Linq.XElement(gcSource, lSteps)
        If DocDefn IsNot Nothing Then lNode.AddFirst(DocDefn.ToXMLNode())
        lNode.SetAttributeValue(gcSourceApp, CInt(SourceApp))
        lNode.SetAttributeValue(gcSourceSyvarel, If(SyvarelUrl, ""))
        lNode.SetAttributeValue(gcContext, If(_context, ""))
        lNode.SetAttributeValue(gcCreateTime, gCreateTime.ToString(Globalization.CultureInfo.InvariantCulture))
        lNode.SetAttributeValue(gcUpdateTime, gUpdateTime.ToString(Globalization.CultureInfo.InvariantCulture))
        lNode.SetAttributeValue(gcUpdateValue, If(gUpdateValue, "").ToString())
        lNode.SetAttributeValue(gcLastValue, If(gLastValue, "").ToString())
        lNode.SetAttributeValue(gcPDFPageNumber, gPDFPageNumber)
        Return New System.Xml.Linq.XElement("DMLinkLib", lNode).ToString()
    End Function
End Class
