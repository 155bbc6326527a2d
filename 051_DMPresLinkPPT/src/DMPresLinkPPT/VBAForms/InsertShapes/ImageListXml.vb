Imports System
Imports System.Collections.Generic

Namespace DMPresLinkPPT.VBAForms.InsertShapes

  ''' ------------------------------------------------------------------------------------------------------------------------------------------------------
  ''' <summary>
  ''' Schema for ImageList.xml file (list of all the images in Template\Images or Template\Categories\XyZ folder).
  ''' Note the root element is 'File' which designates that this xml file represents the contents of a template file.
  ''' Note the subelement is 'Img', which contains an attribute of file name, file id, and LastModifiedDateTime of the file.
  ''' 
  ''' Example:
  ''' - <File>
  '''   <Img FileName="example-screenshot.png" Id="0123456789ABCDEF!1" LastModifiedDateTime="2018-11-19T16:26:57-08:00" />
  ''' </File>
  ''' 
  ''' </summary>
  ''' ------------------------------------------------------------------------------------------------------------------------------------------------------
  <Xml.Serialization.XmlRoot("File")> _
  Public Class ImageListXml

    ''' <summary>
    ''' Initialised here so that a file with no Img elements still gives an empty list to search and
    ''' change.
    ''' </summary>
    <Xml.Serialization.XmlElement("Img")> _
    Public Property Images As New System.Collections.Generic.List(Of Image)

#Region "Nested type: Image"

    <Serializable()>
    Public Class Image
      Public Sub New()
        FileName = String.Empty
        Id = String.Empty
        ' Goes through the setter so the string form is never Nothing. Parsing a missing string
        ' would throw.
        LastModifiedDateTime = New DateTimeOffset()
      End Sub

      Public Sub New(fileName As String, id As String, lastModifiedDateTime As DateTimeOffset)
        Me.FileName = fileName
        Me.Id = id
        Me.LastModifiedDateTime = lastModifiedDateTime
      End Sub

      <Xml.Serialization.XmlAttribute("FileName")>
      Public Property FileName As String

      <Xml.Serialization.XmlAttribute("Id")>
      Public Property Id As String

      <Xml.Serialization.XmlAttribute("LastModifiedDateTime")>
      Public Property LastModifiedDateTimeString As String

      ''' <summary>
      ''' Not serialised itself. The attribute is read and written only through
      ''' LastModifiedDateTimeString.
      ''' </summary>
      <Xml.Serialization.XmlIgnore()>
      Public Property LastModifiedDateTime As DateTimeOffset
        Get
          ' Throws if the attribute is missing or malformed. The value is parsed on every read.
          Return DateTimeOffset.Parse(LastModifiedDateTimeString)
        End Get
        Set(value As DateTimeOffset)
          ' The "o" format keeps the offset, e.g. 2018-11-19T16:26:57.0000000-08:00, so the value
          ' parses back to the same instant.
          LastModifiedDateTimeString = value.ToString("o")
        End Set
      End Property

    End Class

#End Region

  End Class
End Namespace
