Imports System.Collections.ObjectModel
Imports System.Runtime.CompilerServices
Imports System.Xml.Linq
Imports DMInterfaces
Imports DMUtilities
Imports SDMUtilities
Imports EvtaTra.Utilities

Partial Public Class iLinkedItem
    Implements ICommentController
    ''' <summary>
    ''' This points to a copy of the linked item in the Host app.  
    ''' If the Host app is Excel, it points to an iEXLLibB.iLinkedValue.iExcelLinkedValue. 
    ''' </summary>
    ''' <remarks></remarks>
    Public AppLinkedItem As Object
    Public LinkedParts As CompatibleCollection

    ''' <summary>
    ''' All field setup runs through Class_Initialize_Renamed before any other member can be used.
    ''' </summary>
    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' Returns Nothing and logs a warning whenever AppLinkedItem does not implement IExcelCellInfo.
    ''' Every read casts again and can log again.
    ''' </summary>
    Public ReadOnly Property ExcelCellInfo As IExcelCellInfo
        Get
            Dim cellInfo = TryCast(AppLinkedItem, IExcelCellInfo)
            If cellInfo Is Nothing Then
                Logger.LogWarning(
                    "Failed to obtain cellInfo from iLinkedItem")
            End If
            Return cellInfo
        End Get
    End Property

#Region " XML Constants "


    Private Const gcLinkedItem As String = "Itm"
    Private Const gcFullItemText As String = "Full"
    Private Const gcLinkedParts As String = "Prts"

    Private gFullItemText As String

#End Region

#Region " Methods "

    Public Function LoadFromXMLStr(Optional vXML As String = "",
                                   Optional vFileFullName As String = "") As Boolean

        ' Any runtime error, including a missing file, ends at the error label and returns False.
        On Error GoTo LoadFromXMLStrErr        ' File does not exist?  
        ' oDMVBLib is module-level, so its XML reader is shared by every loader and must be
        ' cleared before each load.
        oDMVBLib.iXML.ClearAll()
        If oDMVBLib.iXML.GetTopXMLNode(vFileFullName, vXML, dmXMLVersionLinkLib) _
                Is Nothing Then
            GoTo LoadFromXMLStrErr
        Else
            ' Selects the Itm element. LoadFromXMLNode then reads from the reader's current node.
            oDMVBLib.iXML.WNode(gcLinkedItem)
            ' Success jumps past the error label; every other path falls through and returns
            ' False.
            If LoadFromXMLNode(oDMVBLib.iXML.oNode) Then LoadFromXMLStr = True : GoTo LoadFromXMLStrExit
        End If

LoadFromXMLStrErr:
        LoadFromXMLStr = False
LoadFromXMLStrExit:
    End Function

    ''' <summary>
    ''' When the cast fails, the warning is logged once and nothing is coloured. When it succeeds,
    ''' the property is read twice.
    ''' </summary>
    Private Sub RunAutoColorIfAutoColorOnEntry()
        If Not ExcelCellInfo Is Nothing Then
            ExcelCellInfo.AutoColorCellIfAutoColorOnEntry()
        End If
    End Sub

#End Region ' Methods
#Region " Source Comments Implementation "

    ''' <summary>
    ''' ReadOnly keeps one collection instance for the life of the item, so anything bound to
    ''' Comments stays attached.
    ''' </summary>
    Private ReadOnly _comments As New ObservableCollection(Of ILinkedItemComment)

    ''' <summary>
    ''' The comment is added before saving so the stored XML includes it, and colouring runs only
    ''' after the save.
    ''' </summary>
    Public Function AddComment(content As String) As ILinkedItemComment Implements ICommentController.AddComment
        Dim comment = New CommentEntry(content, Me)
        _comments.Add(comment)

        SaveComments()
        RunAutoColorIfAutoColorOnEntry()
        Return comment
    End Function

    Public Sub SaveComments() Implements ICommentController.SaveComments
        ' the implicit load/save inside store to LinkLib with various user actions, therefore
        ' no load/save function is provided, user really cannot bypass the actual user actions
        StoreLinkInfo()
    End Sub

    Public Sub DeleteComment(commentToDelete As ILinkedItemComment) Implements ICommentController.DeleteComment
        ' Removing an entry that is not in the collection changes nothing, but the item is still
        ' saved and recoloured.
        Comments.Remove(commentToDelete)

        SaveComments()
        RunAutoColorIfAutoColorOnEntry()
    End Sub

    ''' <summary>
    ''' Returns the live collection, so changes made through it directly are not stored until
    ''' SaveComments runs.
    ''' </summary>
    Public ReadOnly Property Comments As ObservableCollection(Of ILinkedItemComment) Implements ICommentController.Comments
        Get
            Return _comments
        End Get
    End Property

    ''' <summary>
    ''' Populate comments collection from xml node. this method is primary used by SourceLib.
    ''' </summary>
    ''' <param name="node"></param>
    Private Sub LoadCommentsFromXmlNode(node As XElement)
        Try
            ' Clearing first means a node with no Comments element leaves the collection empty
            ' rather than holding earlier entries.
            Comments.Clear()
            Dim commentsNode = oDMVBLib.iXML.GNode(gcComments, node)
            If commentsNode Is Nothing Then Return

            ' Each child element becomes one CommentEntry, which is linked back to this item
            ' before it is added.
            For Each commentNode In commentsNode.Elements()
                Dim entry = XmlHelper.FromXElement(Of CommentEntry)(commentNode)
                entry.SetParentLinkedItem(Me)
                Comments.Add(entry)
            Next
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' To serialize the collection of comments into xml, the node (<Comments/>)is created if this
    ''' iLinkedItem is newly constructed, and whether it should be replaced, its owner(iSource)
    ''' is responsible to pass the correct xml instance 
    ''' </summary>
    ''' <param name="xml"></param>
    Private Sub WriteCommentsToXmlNode(xml As DMVBLibB.iXML)
        Try
            xml.OElem(gcComments) ' <Comments> is to group the individual <Cmt/> elements
            For Each iComment In Comments
                ' Each entry has its own Try, so one failing entry is logged and the others are
                ' still written.
                Try
                    ' Entries of any other ILinkedItemComment type are logged and left out of the
                    ' XML.
                    Dim comment = TryCast(iComment, CommentEntry)
                    If comment Is Nothing Then
                        Logger.LogError("the entry in Comments collection cannot be casted to CommentEntry")
                        Continue For
                    End If
                    comment.AppendToXml(xml)
                Catch ex As Exception
                    Logger.LogError("Failed to append comment entry to XML", ex)
                End Try
            Next
            xml.CElem(gcComments)
        Catch ex As Exception
            Logger.LogError("Failed to write comments to XML", ex)
        End Try
    End Sub

#End Region
#Region " Other Constants "

    Private Const gcComments = "Comments"  ' collection element

#End Region


    Private Sub Class_Initialize_Renamed()
        LinkedParts = New CompatibleCollection
    End Sub

    ''' <summary>
    ''' The item's whole text, as it was when the link info was stored (vRefresh asks the host's
    ''' item for it anew).
    ''' </summary>
    Default Public ReadOnly Property FullItemText(ByVal vRefresh As Boolean) As String
        Get
            If vRefresh AndAlso AppLinkedItem IsNot Nothing Then
                Try
                    gFullItemText = CStr(AppLinkedItem.Text)
                Catch ex As Exception
                    Logger.LogWarning("The linked item gives no text: " & ex.Message)
                End Try
            End If
            Return gFullItemText
        End Get
    End Property

    ''' <summary>
    ''' Reads the item (the Itm element: its full text and its parts under Prts, its comments).
    ''' </summary>
    Private Function LoadFromXMLNode(ByVal vNode As System.Xml.Linq.XElement) As Boolean
        If vNode Is Nothing Then Return False
        gFullItemText = oDMVBLib.iXML.GAttr(gcFullItemText, vNode)
        LinkedParts = New CompatibleCollection
        Dim parts = vNode.Element(gcLinkedParts)
        If parts IsNot Nothing Then
            For Each partNode In parts.Elements()
                Dim part As New iLinkedPart
                If part.LoadFromXMLNode(partNode) Then LinkedParts.Add(part)
            Next
        End If
        LoadCommentsFromXmlNode(vNode)
        Return True
    End Function

    ''' <summary>
    ''' Writes the item's link info back to the host's item it belongs to (its LinkInfo), where
    ''' LoadFromXMLStr reads it.
    ''' </summary>
    Private Sub StoreLinkInfo()
        If AppLinkedItem Is Nothing Then Return
        Dim xml As New DMVBLibB.iXML
        xml.DMHeader("LinkLib", "", dmXMLVersionLinkLib)
        xml.OElem(gcLinkedItem)
        xml.Attr(gcFullItemText, gFullItemText)
        WriteCommentsToXmlNode(xml)
        xml.CElem(gcLinkedItem)
        Try
            AppLinkedItem.LinkInfo = xml.XML
        Catch ex As Exception
            Logger.LogError("Failed to store the link info of the linked item", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Takes the link off the host's item: its parts and comments go, and its stored link info is
    ''' cleared.
    ''' </summary>
    Public Sub Unlink()
        LinkedParts = New CompatibleCollection
        _comments.Clear()
        If AppLinkedItem IsNot Nothing Then AppLinkedItem.LinkInfo = ""
    End Sub
End Class
