Imports EvtaTra.Utilities
Imports System.Xml

''' <summary>
''' Holds one source file's identity and paths, plus working flags used while linking. Only AppType,
''' FileUID, FileName, the three paths and Description are written to XML and read back.
''' </summary>
Public Class iSrcFile
    Public AppType As Integer 'App type
    Public FileUID As String = ""
    Public FileName As String = ""
    Public PathLocal As String = ""
    Public PathNet As String = ""
    Public PathActive As String = ""
    Public Description As String = ""
    Public SrcLMs As New iSrcLMs 'collection of srclms
    Public OpenedFile As Boolean 'temporary flag
    Public BlankName As String 'TEMP
    Public XLCalc As Integer 'temporary location to store global Excel calc setting
    Public XLAlerts As Boolean
    Public XLSaveCalc As Boolean 'whether changes find during calc should be saved
    Public ChangedCalcs As Boolean 'whether calcs changed during link
    Public LoadedLMs As Boolean 'whether lms have already been loaded for calc
    Public LocateResultFileLevel As Integer
    Public PathOfOpenConflictFile As String  'set when this src file has been replaced by an open file
    Public FileUIDOfOpenConflictFile As String  'set when this src file has been replaced by an open file
    Public UseBestGuessIfLandmarkNA As iEnum.dmTrueFalseUninit
    Public AutoUseBestGuess As iEnum.dmTrueFalseUninit
    Public UpdateStoredLinkForBestGuess As iEnum.dmTrueFalseUninit
    Public AltFileName As String
    Public DontPromptAltFileName As Boolean
    Public MRUNames
#Region " XML Definitions "
    Private Const gcXMLItem As String = "Item"

    Private Const gcXMLAppType As String = "AppType"
    Private Const gcXMLFileUID As String = "FileUID"
    Private Const gcXMLFileName As String = "Filename"
    Private Const gcXMLPathLocal As String = "PathLocal"
    Private Const gcXMLPathNet As String = "PathNet"
    Private Const gcXMLPathActive As String = "PathActive"
    Private Const gcXMLDescription As String = "Description"
#End Region
    Public ReadOnly Property DisplayPath() As String
        Get
            ' When FileUID is set, its directory part is shown. Otherwise PathActive is shown as
            ' it is. If the split throws, the error is logged and an empty string is returned.
            If Not String.IsNullOrEmpty(FileUID) Then
                Try
                    Dim path As String
                    Dim name As String = ""
                    iString.SplitFileFullName(FileUID, path, name)
                    DisplayPath = path
                Catch ex As Exception
                    Logger.LogError(ex, "t:\source\ralromex\Common\DMVBLibB_NET\iSrcFile.vb", 121, "DisplayPath")
                    DisplayPath = ""
                End Try
            Else
                DisplayPath = PathActive
            End If
        End Get
    End Property

    Public ReadOnly Property FullName() As String
        Get
            Try
                Dim path As String
                'Assign unconditionally in case it's current erroneously contains a value
                path = If(String.IsNullOrEmpty(PathActive), PathLocal, PathActive)
                Return iString.MakeFullName(FileName, path)
            Catch ex As Exception
                Logger.LogError(ex, "t:\source\ralromex\Common\DMVBLibB_NET\iSrcFile.vb", 150, "FullName")
                FullName = ""
            End Try
        End Get
    End Property

    Public ReadOnly Property TemplateName() As String
        Get
            ' Returns the text after the last backslash, e.g. "C:\T\a.pot" gives "a.pot". With no
            ' backslash, LastIndexOf gives -1, so the whole PathActive comes back.
            Return PathActive.Substring(PathActive.LastIndexOf("\", StringComparison.Ordinal) + 1)
        End Get
    End Property

    ''' <summary>
    ''' Any error, including a failed attribute conversion such as a non-numeric AppType, jumps to
    ''' the exit and returns False. Fields assigned before the failure keep their new values.
    ''' </summary>
    Public Overridable Function LoadFromXML(vNode) As Boolean
        On Error GoTo ProcError

        AppType = oXML.GAttr(gcXMLAppType, CType(vNode, XElement))
        FileUID = oXML.GAttr(gcXMLFileUID, CType(vNode, XElement))
        FileName = oXML.GAttr(gcXMLFileName, CType(vNode, XElement))
        PathLocal = oXML.GAttr(gcXMLPathLocal, CType(vNode, XElement))
        PathNet = oXML.GAttr(gcXMLPathNet, CType(vNode, XElement))
        PathActive = oXML.GAttr(gcXMLPathActive, CType(vNode, XElement))
        Description = oXML.GAttr(gcXMLDescription, CType(vNode, XElement))

        LoadFromXML = True

ProcError:
        Exit Function
    End Function

    Public Sub StoreXML()

        ' Everything StoreXMLValues writes, including attributes added by overrides, lands inside
        ' this one Item element.
        oXML.OElem(gcXMLItem, True)
        StoreXMLValues()
        oXML.CElem(gcXMLItem, True, "")

    End Sub

    Protected Overridable Sub StoreXMLValues()
        ' When the file was replaced by an open file, the conflict path and UID overwrite this
        ' object's own fields before any is written. The replacement therefore stays in memory as
        ' well as in the written UID and paths.
        If LocateResultFileLevel = iEnum.dmFileLevelConflictType.ctChangeToOpenFile Then
            PathLocal = PathOfOpenConflictFile
            PathNet = PathOfOpenConflictFile
            PathActive = PathOfOpenConflictFile
            FileUID = FileUIDOfOpenConflictFile
        End If
        oXML.Attr(gcXMLAppType, AppType)
        oXML.Attr(gcXMLFileUID, FileUID)
        oXML.Attr(gcXMLFileName, FileName)
        oXML.Attr(gcXMLPathLocal, PathLocal)
        oXML.Attr(gcXMLPathNet, PathNet)
        oXML.Attr(gcXMLPathActive, PathActive)
        oXML.Attr(gcXMLDescription, Description)

    End Sub

    Public Function LoadXML(vXML As String) As Boolean
        On Error GoTo ProcError

        Dim oState As iDMState = Nothing

        oState = New iDMState
        oXML.ClearAll()
        ' Loading goes ahead only when the top node matches this ID. WriteXML stamps the same ID,
        ' so its output reads back here. Otherwise the result stays False.
        If oXML.GetTopXMLNode("", vXML, "C591227E-C126-49DE-B816-0EB840665770", True, "BelreVo") IsNot Nothing Then
            ' Positions the shared oXML on the Item element before the attributes are read from
            ' it.
            oXML.WNode(gcXMLItem, Nothing, False)
            If LoadFromXML(Nothing) Then
                LoadXML = True
            End If
        End If
        ' Dispose runs on both the normal and the error path. After a normal finish oState is
        ' already Nothing, so the second call does nothing.
        oState?.Dispose()
        oState = Nothing
ProcError:
        oState?.Dispose()
        Exit Function
    End Function

    Public Function WriteXML(vProductName As String, vProductVersion As String) As String
        Using Atlas_State As New iDMState()
            ' The shared writer is cleared before and after use, so the output holds only this
            ' item and nothing is left for the next caller.
            oXML.ClearAll()
            oXML.DMHeader(vProductName, vProductVersion, "C591227E-C126-49DE-B816-0EB840665770")
            StoreXML()
            oXML.DMFooter()
            WriteXML = oXML.Xml(False)
            oXML.ClearAll()
        End Using
    End Function

    Public Function GetOXml() As iXML
        Return oXML
    End Function

End Class
