Imports System.Windows.Forms
Imports System.Windows
Imports EvtaTra
Imports EvtaTra.UIUtils.InterfaceConstants
Imports SDMUtilities

Partial Public Class iDocDefn
    Private Const gcVersionCurrent As Short = 2
    Private Const gcVersionCleanDocbodyStart As Short = 2
    Private Const gcRegDocs As String = "Docs"
    Private Const gcDocLocations As String = "DocLocations"
    Private Const gcLocationMarkup As String = "LocationMarkup"
    Private Const gcDocSize As String = "DocSize"
    Private Const gcFileSize As String = "FileSize"
    Private Const gcDocBodyStart As String = "DocBodyStart"
    Private Const gcCompanyName As String = "CompanyName"
    Private Const gcDocClass As String = "DocClass"
    Private Const gcPeriodEnd As String = "PeriodEnd"
    Private Const gcMosInPeriod As String = "MosInPeriod"
    Private Const gcFriendlyName As String = "FriendlyName"
    Private Const gcDescription As String = "Description"
    Private Const gcLastModifiedBy As String = "LastModifiedBy"
    Private Const gcLastModifiedWhen As String = "LastModifiedWhen"
    Private Const gcLastAltPath As String = "AltPath"
    Private Const gcSourceApp As String = "SourceApp"
    Private Const gcFdsUsername As String = "FdsUsername"
    Private Const gcFdsSerial As String = "FdsSerial"
    Private Const gcFdsDocName As String = "FdsDocName"
    Private Const gcFdsDocUrl As String = "FdsDocUrl"
    Private Const gcID As String = "ID"
    Private Const gcCOrder As String = "COrder"
    Private Const gcVersion As String = "Version"
    Private Const gcIsPointer As String = "IsPtr"
    Private Const gcUsernamePlaceholder As String = "$$FDS_USER$$"
    Private Const gcSerialPlaceholder As String = "$$FDS_SERIAL$$"
    ''' <summary>
    ''' A Microsoft.VisualBasic.Collection, so its indices start at 1.
    ''' </summary>
    Public DocLocations As Collection
    'Note these are private because the diffLoadXXX functions perform
    '   special processing.  But we probally don't need to be vigilate
    '   about everyone's disiplin so they are public
    Public FdsDocUrl As String
    Public AltPath As String 'these is transient so I didn't
    '   feel that we needed to create accessors
    Public LocationMarkup As String
    Public DocSize As Integer
    Public CompanyName As String
    Public DocClass As String
    Public PeriodEnd As String
    Public MosInPeriod As Integer
    Public FriendlyName As String
    Public Description As String
    Public LastModifiedBy As String
    Public LastModifiedWhen As String
    Public Index As Integer
    Public COrder As Integer
    Public Version As Integer
    Public Tag As String
    ''' <summary>
    ''' These are private, and only read-only properties expose them, so only this class changes
    ''' them.
    ''' </summary>
    Private gFileSize As Integer
    Private gDocBodyStart As String
    Private gSourceApp As iLinkLibConst.dmSourceApp
    Private gOrigLocations As Collection
    'codified
    Private gUsername As String, gSerial As String
    Private gFdsDocName As String, gID As String
    Private gIsPointer As Boolean

    Public Sub New()
        Call Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' Returns the <see cref="iDocDefn">document</see>'s file size.
    ''' </summary>
    ''' <value>Read only.</value>
    Public ReadOnly Property FileSize() As Integer
        Get
            FileSize = gFileSize
        End Get
    End Property

    ''' <summary>
    ''' Returns the file-locator of the starting point of the
    ''' body portion of a <see cref="iDocDefn">document</see>.
    ''' </summary>
    ''' <value>Read only.</value>
    Public ReadOnly Property DocBodyStart() As String
        Get
            DocBodyStart = gDocBodyStart
        End Get
    End Property

    Public ReadOnly Property IsPointer() As Boolean
        Get
            IsPointer = gIsPointer
        End Get
    End Property

    ''' <summary>
    ''' Populate this object (<see cref="iDocDefn"></see>) from the XML
    ''' </summary>
    Public Function LoadFromXMLStr(Optional ByVal vXML As String = "", Optional ByVal vFileFullName As String = "") As Boolean
        'DON'T ASSUME ANYTHING IS CLEAR
        On Error GoTo ErrHandler

        'get the root node of the XML; return w/ error if we were unable to
        'XML parse (call ClearAll INSIDE the On Error GoTo)
        oDMVBLib.iXML.ClearAll()
        ' If no top node is returned, the function exits with the default False. ClearAll runs
        ' before the parse, so nothing from an earlier load stays in iXML.
        If oDMVBLib.iXML.GetTopXMLNode(vFileFullName, vXML, "C591227E-C126-49DE-B816-0EB840665770", True, "BelreVo") Is Nothing Then Exit Function
        oDMVBLib.iXML.WNode("DocDefn", Nothing, False)
        'get the info
        If LoadFromXMLNode(oDMVBLib.iXML.oNode) Then LoadFromXMLStr = True

lExit:
        Exit Function
ErrHandler:
        ' Errors are not logged here. Any failure simply returns False.
        Resume lExit
    End Function


    Private Sub Class_Initialize_Renamed()
        DocLocations = New Collection
        gOrigLocations = New Collection
        Version = gcVersionCurrent
    End Sub

    ''' <summary>
    ''' Reads the definition (the DocDefn element): what identifies the document (its size, body
    ''' start, company, class, period, names, who changed it last and when, its application, its
    ''' ids and order) and its locations under DocLocations.
    ''' </summary>
    Public Function LoadFromXMLNode(ByVal vNode As System.Xml.Linq.XElement) As Boolean
        If vNode Is Nothing Then Return False
        Dim xml = oDMVBLib.iXML
        LocationMarkup = xml.GAttr(gcLocationMarkup, vNode)
        DocSize = CInt(Val(xml.GAttr(gcDocSize, vNode)))
        gFileSize = CInt(Val(xml.GAttr(gcFileSize, vNode)))
        gDocBodyStart = xml.GAttr(gcDocBodyStart, vNode)
        CompanyName = xml.GAttr(gcCompanyName, vNode)
        DocClass = xml.GAttr(gcDocClass, vNode)
        PeriodEnd = xml.GAttr(gcPeriodEnd, vNode)
        MosInPeriod = CInt(Val(xml.GAttr(gcMosInPeriod, vNode)))
        FriendlyName = xml.GAttr(gcFriendlyName, vNode)
        Description = xml.GAttr(gcDescription, vNode)
        LastModifiedBy = xml.GAttr(gcLastModifiedBy, vNode)
        LastModifiedWhen = xml.GAttr(gcLastModifiedWhen, vNode)
        AltPath = xml.GAttr(gcLastAltPath, vNode)
        gSourceApp = CType(CInt(Val(xml.GAttr(gcSourceApp, vNode))), iLinkLibConst.dmSourceApp)
        gUsername = xml.GAttr(gcFdsUsername, vNode)
        gSerial = xml.GAttr(gcFdsSerial, vNode)
        gFdsDocName = xml.GAttr(gcFdsDocName, vNode)
        FdsDocUrl = xml.GAttr(gcFdsDocUrl, vNode)
        gID = xml.GAttr(gcID, vNode)
        COrder = CInt(Val(xml.GAttr(gcCOrder, vNode)))
        Version = CInt(Val(xml.GAttr(gcVersion, vNode)))
        gIsPointer = oDMVBLib.iString.ConvertToBool(xml.GAttr(gcIsPointer, vNode))
        DocLocations = New Collection
        Dim locations = vNode.Element(gcDocLocations)
        If locations IsNot Nothing Then
            For Each location In locations.Elements()
                DocLocations.Add(location.Value)
            Next
        End If
        Return True
    End Function

    Public Property SourceApp() As iLinkLibConst.dmSourceApp
        Get
            Return gSourceApp
        End Get
        Set(value As iLinkLibConst.dmSourceApp)
            gSourceApp = value
        End Set
    End Property

    Public WriteOnly Property FdsSerial() As String
        Set(value As String)
            gSerial = value
        End Set
    End Property

    Public WriteOnly Property FdsUsername() As String
        Set(value As String)
            gUsername = value
        End Set
    End Property

    Public ReadOnly Property ID() As String
        Get
            Return gID
        End Get
    End Property

    ''' <summary>
    ''' Defines the document as a PDF at vLocation: where its body starts, its size (pages) and its
    ''' file size; the location becomes its only one.
    ''' </summary>
    Public Sub LoadFromPDFDoc(vLocation As String, vDocBodyStart As String, vDocSize As Integer, vFileSize As Integer)
        DocLocations = New Collection
        DocLocations.Add(vLocation)
        gDocBodyStart = vDocBodyStart
        DocSize = vDocSize
        gFileSize = vFileSize
    End Sub

    ''' <summary>
    ''' Where the document may be: its locations, then its alternative path, each once.
    ''' </summary>
    Public Function PossibleDocLocations() As Collection
        Dim lResult As New Collection
        For Each lLocation In DocLocations
            If Not lResult.Contains(CStr(lLocation)) Then lResult.Add(lLocation, CStr(lLocation))
        Next
        If Not String.IsNullOrEmpty(AltPath) AndAlso Not lResult.Contains(AltPath) Then lResult.Add(AltPath, AltPath)
        Return lResult
    End Function

    Public Property FdsDocName() As String
        Get
            Return gFdsDocName
        End Get
        Set(value As String)
            gFdsDocName = value
        End Set
    End Property

    ''' <summary>
    ''' The document's locations as one text, separated by semicolons.
    ''' </summary>
    Public ReadOnly Property LocationsStr() As String
        Get
            Return String.Join(";", DocLocations.Cast(Of Object).Select(Function(l) CStr(l)))
        End Get
    End Property

    ''' <summary>
    ''' The definition as one value (its fields in a fixed order), to copy it into another
    ''' definition.
    ''' </summary>
    Public Property Var() As Object
        Get
            Return New Object() {DocLocations, FdsDocUrl, AltPath, LocationMarkup, DocSize, CompanyName, DocClass, PeriodEnd,
                MosInPeriod, FriendlyName, Description, LastModifiedBy, LastModifiedWhen, COrder, Version, gFileSize,
                gDocBodyStart, gSourceApp, gUsername, gSerial, gFdsDocName, gID}
        End Get
        Set(ByVal vVar As Object)
            Dim v = CType(vVar, Object())
            DocLocations = New Collection
            For Each lLocation In CType(v(0), Collection)
                DocLocations.Add(lLocation)
            Next
            FdsDocUrl = v(1) : AltPath = v(2) : LocationMarkup = v(3) : DocSize = v(4) : CompanyName = v(5)
            DocClass = v(6) : PeriodEnd = v(7) : MosInPeriod = v(8) : FriendlyName = v(9) : Description = v(10)
            LastModifiedBy = v(11) : LastModifiedWhen = v(12) : COrder = v(13) : Version = v(14) : gFileSize = v(15)
            gDocBodyStart = v(16) : gSourceApp = v(17) : gUsername = v(18) : gSerial = v(19) : gFdsDocName = v(20) : gID = v(21)
        End Set
    End Property

    ''' <summary>Where a copy of the document's page is kept on this machine (by the definition's ID).</summary>
    Public ReadOnly Property LocationCache() As String
        Get
            Return IO.Path.Combine(IO.Path.GetTempPath(), "DMCache_" & gID & ".htm")
        End Get
    End Property

    ''' <summary>Defines the document as the page vHTMLDoc shows: its address, where its body starts and its size.</summary>
    Public Sub LoadFromHTMLDoc(ByVal vHTMLDoc As mshtml.HTMLDocument)
        Dim lLocation As New iLocation
        DocLocations = New Collection
        DocLocations.Add(lLocation.GetURLUnencoded(vHTMLDoc))
        lLocation.HTMLDocInfo(vHTMLDoc, gDocBodyStart, DocSize)
    End Sub

    ''' <summary>The definition as its DocDefn element, as LoadFromXMLNode reads it.</summary>
    Public Function ToXMLNode() As System.Xml.Linq.XElement
        Dim lLocations As New System.Xml.Linq.XElement(gcDocLocations)
        If DocLocations IsNot Nothing Then
            For Each lLocation In DocLocations
                lLocations.Add(New System.Xml.Linq.XElement("L", CStr(lLocation)))
            Next
        End If
        Dim lAttributes = New Object(,) {{gcLocationMarkup, LocationMarkup}, {gcDocSize, DocSize}, {gcFileSize, gFileSize},
            {gcDocBodyStart, gDocBodyStart}, {gcCompanyName, CompanyName}, {gcDocClass, DocClass}, {gcPeriodEnd, PeriodEnd},
            {gcMosInPeriod, MosInPeriod}, {gcFriendlyName, FriendlyName}, {gcDescription, Description},
            {gcLastModifiedBy, LastModifiedBy}, {gcLastModifiedWhen, LastModifiedWhen}, {gcLastAltPath, AltPath},
            {gcSourceApp, CInt(gSourceApp)}, {gcFdsUsername, gUsername}, {gcFdsSerial, gSerial}, {gcFdsDocName, gFdsDocName},
            {gcFdsDocUrl, FdsDocUrl}, {gcID, gID}, {gcCOrder, COrder}, {gcVersion, Version}, {gcIsPointer, gIsPointer}}
        Dim lNode As New System.Xml.Linq.XElement(gcDocDefn, lLocations)
        For i = 0 To lAttributes.GetUpperBound(0)
            lNode.SetAttributeValue(CStr(lAttributes(i, 0)), If(lAttributes(i, 1), "").ToString())
        Next
        Return lNode
    End Function
End Class
