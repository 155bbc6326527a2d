' Describes a linked graphic by its source file path, title, category, image file extension and
' optional image folder, and leaves the graphic object, copying, rename permission and full path
' to subclasses. Derived classes set all five values once through the protected constructor.
' Afterwards only the title and extension can change, and only from a subclass. Callers read the
' stored path either raw through FilePath or decoded through GetDecodedSourcePres.
Namespace DMPresLinkPPT
    Public MustInherit Class GraphicsInfo
        ReadOnly gSourceFilePath As String
        ReadOnly gCategory As String
        Protected ReadOnly gImageFolder As String
        Protected gImageFileExtension As String
        Private gTitle As String

        ''' <summary>
        ''' The image folder defaults to an empty string, so ImageFolderPath returns "" rather than
        ''' Nothing when a subclass omits it.
        ''' </summary>
        Protected Sub New(vSourceFilePath As String, vTitle As String, vCategory As String, vImageFileExtension As String, Optional vImageFolder As String = "")
            gSourceFilePath = vSourceFilePath
            gTitle = vTitle
            gCategory = vCategory
            gImageFileExtension = vImageFileExtension
            gImageFolder = vImageFolder
        End Sub

        Public MustOverride ReadOnly Property GraphicObject As Object

        Public MustOverride Sub Copy()

        Public MustOverride Function CanRename() As Boolean

        Public Property Title As String
            Get
                Return gTitle
            End Get
            Protected Set(value As String)
                gTitle = value
            End Set
        End Property

        Public ReadOnly Property Category As String
            Get
                Return gCategory
            End Get
        End Property

        Public ReadOnly Property ImageFolderPath As String
            Get
                Return gImageFolder
            End Get
        End Property

        Public MustOverride ReadOnly Property FullPath As String

        Public ReadOnly Property FilePath As String
            Get
                Return gSourceFilePath
            End Get
        End Property

        ''' <summary>
        ''' The decoder is reached through late binding via CObj, so the DecodeString call is
        ''' resolved only at run time.
        ''' </summary>
        Public Function GetDecodedSourcePres() As String
            Return CObj(mDOM.oDMVBLib.iString).DecodeString(gSourceFilePath)
        End Function

        ''' <summary>
        ''' Unless a subclass overrides it, this returns Nothing.
        ''' </summary>
        Public Overridable Function GetTargetShapeInformation(lToPres As Microsoft.Office.Interop.PowerPoint.Presentation) As ShapePositionAndMetaData
        End Function
    End Class
End Namespace
