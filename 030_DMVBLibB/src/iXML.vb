Imports System.IO
Imports System.Xml.Linq
Imports DMCoiCom_NET


''' <summary>
''' Builds and reads XML with a cursor. _root holds the tree and _currentElement is the cursor.
''' OElem moves the cursor down, CElem moves it up, and Elem and Attr write at it. Several methods
''' fall back to the root when the cursor is Nothing.
''' </summary>
Public Class iXML

#Region "XML Constants"
    Private Const gXMLTagData As String = "Data"
    Private Const gXMLAttrVendor As String = "vendor"
    Private Const gXMLAttrApplication As String = "application"
    Private Const gXMLAttrAppVersion As String = "version"
    Private Const gXMLAttrXMLVersion As String = "XMLVersion"
    Private Const gXMLAttriXMLVersion As String = "iXMLVersion"
    ''' <summary>
    ''' DMHeader and WriteStdColorsXML write this value as iXMLVersion. It is separate from the
    ''' caller-supplied XMLVersion.
    ''' </summary>
    Private Const gXMLiXMLVersion As String = "1"

#End Region

#Region "properties"
    Public oNodes As List(Of XElement)

    Private _document As XDocument
    Private _root As XElement
    Private _currentElement As XElement
    Public Property oNode As XElement
        Get
            Return _currentElement
        End Get
        Set(value As XElement)
            _currentElement = value
        End Set
    End Property
#End Region

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Load throws on a missing or malformed file rather than returning Nothing, so the exception
    ''' reaches the caller.
    ''' </summary>
    Public Sub New(fileName As String)
        'load the file to the document object
        Dim doc As XDocument = XDocument.Load(fileName)
        If doc Is Nothing Then
            Return
        Else
            _document = doc
            _root = _document.Root
            _currentElement = _root
        End If
    End Sub

    Public Sub ClearAll()
        _root = Nothing
        _currentElement = Nothing
        _document = Nothing
    End Sub

    ''' <summary>
    ''' Serializes only the root element, without an XML declaration. With vClear, the getter resets
    ''' the builder after reading and the setter resets it before parsing. Parse throws on malformed
    ''' text.
    ''' </summary>
    Public Property XML(Optional vClear As Boolean = False) As String
        Get
            If _root Is Nothing Then
                Return ""
            Else
                Dim result As String = _root.ToString

                If vClear = True Then
                    ClearAll()
                End If

                Return result
            End If
        End Get
        Set(value As String)
            If vClear = True Then ClearAll()
            _document = XDocument.Parse(value)
            If _document IsNot Nothing Then
                _root = _document.Root
                _currentElement = _root
            End If
        End Set
    End Property

    ''' <summary>
    ''' Requires a cursor; unlike Elem, this does not fall back to the root.
    ''' </summary>
    Public Sub AppendElementToCurrentElement(elementToAppend As XElement)
        _currentElement.Add(elementToAppend)
    End Sub


    ''' <summary>
    ''' Creates an element from the passed arguments and appends it to the current element.
    ''' Data is stored inside of a CDATA section to avoid illegal characters to be added to
    ''' the XML.
    ''' </summary>
    ''' <param name="vElem"></param>
    ''' <param name="vBody"></param>
    Public Sub Elem(vElem As String, Optional vBody As String = "")

        ' A non-empty body is wrapped in CDATA. An empty body gives an element with empty text
        ' content.
        Dim data As XCData = Nothing
        If Not String.IsNullOrEmpty(vBody) Then
            data = New XCData(vBody)
        End If


        Dim newElem As XElement
        If data IsNot Nothing Then
            newElem = New XElement(vElem, data)
        Else
            newElem = New XElement(vElem, vBody)
        End If

        If _currentElement IsNot Nothing Then
            _currentElement.Add(newElem)
        ElseIf _root IsNot Nothing Then
            _root.Add(newElem)
        Else
            ' With no tree yet, the new element becomes the root but the cursor stays Nothing, so
            ' later Elem calls append under it.
            _root = newElem
        End If
    End Sub

    ''' <summary>
    ''' Opens a child under the cursor and moves the cursor into it. On an empty builder, the first
    ''' call creates the root instead.
    ''' </summary>
    Public Sub OElem(vElem As String, Optional vAttributes As Boolean = False)
        If _currentElement Is Nothing Then
            If _root Is Nothing Then
                _root = New XElement(vElem)
                _currentElement = _root
                Return
            Else
                _currentElement = _root
            End If
        End If

        Dim newElem As New XElement(vElem)
        _currentElement.Add(newElem)
        _currentElement = newElem

    End Sub

    Public Sub Attr(vAttr As String, vValue As String)
        If _currentElement Is Nothing Then _currentElement = _root

        If _currentElement IsNot Nothing Then
            ' A null value is stored as an empty attribute, because SetAttributeValue with Nothing
            ' removes the attribute.
            If vValue Is Nothing Then vValue = ""
            _currentElement.SetAttributeValue(vAttr, iString.MakeXMLFriendly(vValue))
        End If
    End Sub

    Public Sub CElem(vElem As String, Optional vAttributes As Boolean = False, Optional vBody As String = "")

        ' Setting Value replaces every child node of the cursor. Pass a body only for elements
        ' that have no child elements.
        If Not String.IsNullOrEmpty(vBody) AndAlso _currentElement IsNot Nothing Then
            _currentElement.Value = vBody
            ' Serializing the text node throws when the body holds characters XML cannot carry.
            ' The fallback replaces control characters with spaces and logs which element was
            ' affected.
            Try
                _currentElement.FirstNode.ToString()
            Catch
                _currentElement.Value = iString.ReplaceControlCharacters(vBody, " ")
                EvtaTra.Utilities.Logger.LogWarning("The control characters were removed from the text while creating link's " & vElem)
            End Try
        End If

        ' Requires a cursor. Closing at the root leaves the cursor on the root, since the root has
        ' no parent.
        If _currentElement.Parent IsNot Nothing Then _currentElement = _currentElement.Parent

    End Sub

    Public Sub XMLHeader()

    End Sub

    Public Sub DMHeader(Optional vDMProductName As String = "", Optional vDMProductVersion As String = "", Optional vDMXMLVersion As String = "")
        ' Creates a Data root when none exists; otherwise it stamps the existing root, whatever
        ' its name. Empty arguments leave existing attributes untouched, while vendor and
        ' iXMLVersion are always written.
        If _root Is Nothing Then _root = New XElement(gXMLTagData)

        _root.SetAttributeValue(gXMLAttrVendor, "BelreVo")

        If Not String.IsNullOrEmpty(vDMProductName) Then _root.SetAttributeValue(gXMLAttrApplication, vDMProductName)
        If Not String.IsNullOrEmpty(vDMProductVersion) Then _root.SetAttributeValue(gXMLAttrAppVersion, vDMProductVersion)
        If Not String.IsNullOrEmpty(vDMXMLVersion) Then _root.SetAttributeValue(gXMLAttrXMLVersion, vDMXMLVersion)
        _root.SetAttributeValue(gXMLAttriXMLVersion, gXMLiXMLVersion)
    End Sub

    Public Sub DMFooter()
    End Sub

    Public Sub Dump(vFileFullName As String)
        If _root Is Nothing Then Return

        ' Save does not create missing folders. A bare file name gives an empty directory name,
        ' so no folder is created for it.
        Dim vDirName As String = Path.GetDirectoryName(vFileFullName)
        If Not String.IsNullOrEmpty(vDirName) Then Directory.CreateDirectory(vDirName)
        _root.Save(vFileFullName)
    End Sub

    ''' <summary>
    ''' Returns the AppVersion attribute of the root node of the given XML file
    ''' </summary>
    ''' <param name="xmlReader">The xmlReader that contains the XML schema file.</param>
    Public Shared Function GetXMLFileVersion(xmlReader As TextReader) As String
        ' Any load failure is treated as no version, so callers get an empty string instead of an
        ' exception.
        Dim doc As XDocument
        Try
            doc = XDocument.Load(xmlReader)
        Catch ex As System.Exception
            doc = Nothing
        End Try
        Return GetVersionAttributeFromRoot(doc)
    End Function

    ''' <summary>
    ''' Returns the AppVersion attribute of the root node of the given XML file
    ''' </summary>
    ''' <param name="vFileFullName">Full path of the XML file.</param>
    Public Shared Function GetXMLFileVersion(vFileFullName As String) As String
        Dim doc As XDocument
        Try
            doc = XDocument.Load(vFileFullName)
        Catch ex As System.Exception
            doc = Nothing
        End Try
        Return GetVersionAttributeFromRoot(doc)
    End Function

    Private Shared Function GetVersionAttributeFromRoot(doc As XDocument) As String
        If doc Is Nothing Then
            Return ""
        Else
            ' Reads the version attribute that DMHeader fills from vDMProductVersion. A missing
            ' attribute converts to Nothing, not an empty string.
            Return CStr(doc.Root.Attribute(gXMLAttrAppVersion))
        End If
    End Function

    ''' <summary>
    ''' Used to create an xmlDocument object and set the global variables "myDoc" and "myRoot" accordingly
    ''' </summary>
    ''' <param name="vXML">(desc: (ignored for non-xml files), type: String, default: "")</param>
    Public Function CreateDoc(vXML As String) As XDocument
        ' A parse failure is logged with the full input and leaves the document Nothing. _root and
        ' the cursor are not updated here; GRoot picks up the new root only while _root is
        ' Nothing.
        Try
            _document = XDocument.Parse(vXML)
        Catch ex As System.Exception
            _document = Nothing
            EvtaTra.Utilities.Logger.LogError("Failed to parse XML: " & vXML)
        End Try
        Return _document
    End Function

    Public Function GRoot(vRootName As String) As XElement
        ' The name check applies only to a root that is already set. A root taken from the
        ' document is returned whatever its name.
        If _root IsNot Nothing Then
            If _root.Name <> vRootName Then
                Return Nothing
            End If
            Return _root
        ElseIf _document IsNot Nothing Then
            _root = _document.Root
            Return _root
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Given a node tag and the source node (if the source node is omitted, the current node is assumed), the function returns the first child node element matching the node tag. Note: the node tag is not case sensitive.
    ''' </summary>
    ''' <param name="vNodeName">(desc: (Required), type: String, default: "")</param>
    ''' <param name="vFromNode">(desc: (Optional), type: XElement, default: Nothing)</param>
    Public Function GNode(vNodeName As String, Optional vFromNode As XElement = Nothing) As XElement
        ' Matching uses the exact XName, which is case-sensitive. Returns Nothing when there is no
        ' cursor or no matching child.
        If vFromNode Is Nothing Then vFromNode = _currentElement
        If vFromNode Is Nothing Then Return Nothing

        Return vFromNode.Element(vNodeName)
    End Function

    ''' <summary>
    ''' Moves the cursor. If no child named vNodeName exists, the cursor becomes Nothing, and later
    ''' Elem and Attr calls write at the root. Using vUp at the root clears the cursor the same way.
    ''' </summary>
    Public Function WNode(Optional vNodeName As String = "", Optional vFromNode As XElement = Nothing, Optional vUp As Boolean = False) As XElement
        If vFromNode Is Nothing Then vFromNode = _currentElement

        If vUp = True Then
            _currentElement = vFromNode.Parent
        Else
            _currentElement = vFromNode.Element(vNodeName)
        End If

        Return _currentElement
    End Function

    Public Function gNodes(vNodeTypeName As String, Optional vFromNode As XElement = Nothing) As List(Of XElement)
        If vFromNode Is Nothing Then vFromNode = _currentElement

        ' On success, oNodes is replaced with a new list. On failure, oNodes is replaced with an
        ' empty list.
        Try
            Dim nodes As IEnumerable(Of XElement) = vFromNode.Elements(vNodeTypeName)
            oNodes = New List(Of XElement)()
            oNodes.AddRange(nodes)
        Catch ex As System.Exception
            oNodes = New List(Of XElement)()
            EvtaTra.Utilities.Logger.LogError("Failed to get nodes", ex)
        End Try
        Return oNodes
    End Function

    Public Sub CTag()

    End Sub

    ''' <summary>
    ''' Reads the standard colors from an XML file (usually located in the DMU folder under filename "PresLinkDefaultColors.xml"
    ''' The format of the returned colors list is string(i,0) = color name, string(i,1) = color value converted to Ole value.
    ''' </summary>
    ''' <param name="vFilePath"></param>
    ''' <returns></returns>
    Public Shared Function ReadStdColorsFromXML(vFilePath As String) As IEnumerable(Of String())
        Try
            Dim rContents As New List(Of String())

            'create default XML if file does not exist
            If Not File.Exists(vFilePath) Then
                ' Writing can return without creating the file, so existence is checked again
                ' afterwards.
                CreateDefaultStdColorsXML(vFilePath)
                If Not File.Exists(vFilePath) Then
                    Return Nothing
                End If
            End If

            Dim doc As XDocument = XDocument.Load(vFilePath)
            If doc Is Nothing Then
                Return Nothing
            End If

            Using New iDMState
                ' Expects a Data root with a Colors child. A different root, or a Color without
                ' Name or Value, throws, and the catch below returns Nothing.
                Dim colorsRoot As XElement = doc.Element(gXMLTagData).Element("Colors")
                If colorsRoot Is Nothing Then Return Nothing

                For Each nodeColor As XElement In colorsRoot.Elements("Color")
                    Dim vName As String = nodeColor.Attribute("Name").Value
                    Dim vValue As String = nodeColor.Attribute("Value").Value
                    ' Values stay as text; callers parse the OLE color integer themselves.
                    rContents.Add({vName, vValue})

                Next nodeColor

                Return rContents

            End Using
        Catch ex As Exception
            ' Any exception is logged and the function returns Nothing.
            EvtaTra.Utilities.Logger.LogError(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates the default standard colors in the DMU folder
    ''' </summary>
    ''' <param name="vFilePath"></param>
    Private Shared Sub CreateDefaultStdColorsXML(vFilePath As String)
        ' Twenty entries, each a name plus an OLE color integer as decimal text, in the layout
        ' WriteStdColorsXML expects.
        Dim rContents As New Collection
        rContents.Add(New String() {"Color1", "255"})
        rContents.Add(New String() {"Color2", "26112"})
        rContents.Add(New String() {"Color3", "6684672"})
        rContents.Add(New String() {"Color4", "16771293"})
        rContents.Add(New String() {"Color5", "65535"})
        rContents.Add(New String() {"Color6", "65280"})
        rContents.Add(New String() {"Color7", "32768"})
        rContents.Add(New String() {"Color8", "6750105"})
        rContents.Add(New String() {"Color9", "16750848"})
        rContents.Add(New String() {"Color10", "6684672"})
        rContents.Add(New String() {"Color11", "0"})
        rContents.Add(New String() {"Color12", "10027212"})
        rContents.Add(New String() {"Color13", "10040064"})
        rContents.Add(New String() {"Color14", "13158"})
        rContents.Add(New String() {"Color15", "153"})
        rContents.Add(New String() {"Color16", "16777215"})
        rContents.Add(New String() {"Color17", "39423"})
        rContents.Add(New String() {"Color18", "16738047"})
        rContents.Add(New String() {"Color19", "6750207"})
        rContents.Add(New String() {"Color20", "15519396"})

        WriteStdColorsXML(vFilePath, rContents, True)
    End Sub

    ''' <summary>
    ''' Writes the standard color dictionary (mColorDict) to the DMU folder.
    ''' The format of the list is string(i,0) = color name, string(i,1) = color value converted to Ole value.
    ''' </summary>
    ''' <param name="vFilePath"></param>
    ''' <param name="vContents">List(val(0) = name, val(1) = ole color)</param>
    ''' <param name="vDefault">True if the file should only contain the default colors</param>
    ''' <remarks></remarks>
    Public Shared Sub WriteStdColorsXML(vFilePath As String, vContents As IEnumerable, Optional vDefault As Boolean = False)

        ' Each item must be a String array with the name at index 0 and the value at index 1; any
        ' other item fails the cast in the loop below.
        If vContents Is Nothing Then Return

        Dim vFileName As String
        mDOM.oFile.StripPath(vFilePath, vFileName, True)
        ' An invalid file name returns silently and nothing is written.
        If Not iFile.PathIsValid(vFileName, True) Then Return

        'Prepare the XML
        Using New iDMState
            'Prepare the header
            Dim irootNode As New XElement(gXMLTagData)
            irootNode.SetAttributeValue(gXMLAttrApplication, "PresLink")
            irootNode.SetAttributeValue(gXMLAttrXMLVersion, "C591227E-C126-49DE-B816-0EB840665770")
            irootNode.SetAttributeValue(gXMLAttriXMLVersion, gXMLiXMLVersion)

            Dim iNodeColors As New XElement("Colors")
            ' Time uses the current culture's date format. Default is written as True or False.
            iNodeColors.SetAttributeValue("Time", CStr(Now))
            iNodeColors.SetAttributeValue("Default", CStr(vDefault))

            For Each vColor As String() In vContents
                Dim iNodeColor As New XElement("Color")
                iNodeColor.SetAttributeValue("Name", vColor(0))
                iNodeColor.SetAttributeValue("Value", vColor(1))

                iNodeColors.Add(iNodeColor)

            Next vColor

            irootNode.Add(iNodeColors)
            ' Overwrites any existing file. The folder must already exist, since Save does not
            ' create it.
            irootNode.Save(vFilePath)
        End Using

    End Sub


    ''' <summary>
    ''' The value of the attribute on the node, which becomes the cursor (on the cursor when
    ''' Nothing); "" when there is no node or no such attribute.
    ''' </summary>
    Public Function GAttr(vAttrName As String, Optional vNode As XElement = Nothing) As String
        If vNode Is Nothing Then vNode = _currentElement Else _currentElement = vNode
        If vNode Is Nothing Then Return ""
        Dim attribute As XAttribute = vNode.Attribute(vAttrName)
        Return If(attribute Is Nothing, "", attribute.Value)
    End Function

    ''' <summary>
    ''' Loads the file (or, without one, the XML text) and puts the cursor on its root, which it
    ''' returns. Nothing when it can't be read, or when the root's vendor or, with vCheckVersion,
    ''' its XMLVersion differ from the ones asked for.
    ''' </summary>
    Public Function GetTopXMLNode(vFileFullName As String, Optional vXML As String = "", Optional vXMLVersion As String = "",
                                  Optional vCheckVersion As Boolean = False, Optional vVendor As String = "") As XElement
        ClearAll()
        Try
            _document = If(String.IsNullOrEmpty(vFileFullName), XDocument.Parse(vXML), XDocument.Load(vFileFullName))
        Catch ex As System.Exception
            EvtaTra.Utilities.Logger.LogError("Failed to read the XML of " & vFileFullName, ex)
            Return Nothing
        End Try
        _root = _document.Root
        If Not String.IsNullOrEmpty(vVendor) AndAlso GAttr(gXMLAttrVendor, _root) <> vVendor Then Return Nothing
        If vCheckVersion AndAlso GAttr(gXMLAttrXMLVersion, _root) <> vXMLVersion Then Return Nothing
        _currentElement = _root
        Return _root
    End Function
End Class
