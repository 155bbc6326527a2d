Imports System.Runtime.InteropServices
Imports System.Threading.Tasks
Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Models

''' <summary>
''' The document management system the links' documents live in, as the link healer asks it.
''' </summary>
Public Interface IDms
    ''' <summary>
    ''' The newest version of the document (by its DMS id, a sharing URL) and the files that share
    ''' its base name; silent asks no sign-in of the user.
    ''' </summary>
    Function GetLatestVersionAsync(docId As String, Optional silent As Boolean = False) As Task(Of LatestVersionFile)
End Interface

''' <summary>
''' Where an open document lives in a document repository.
''' </summary>
Public Interface IDmsRepository
    Function TryExtractDocumentUrl(ByVal doc As Object, <Out> ByRef rDocumentUrl As String) As Boolean
End Interface

Namespace LinkHealing
    ''' <summary>
    ''' Finds the latest version of a document in the repository.
    ''' </summary>
    Public Interface ILinkHealingRepository
        Function GetLatestVersionAsync(docId As String, Optional silent As Boolean = False) As Task(Of LatestVersionFile)
    End Interface
End Namespace

''' <summary>
''' The DMS of SharePoint Online: documents are found by their URL, their versions through the
''' SharePoint Online client.
''' </summary>
Friend Class Dms
    Implements IDms

    Private ReadOnly _repository As IDmsRepository
    Private ReadOnly _linkHealing As LinkHealing.ILinkHealingRepository

    Public Sub New(repository As IDmsRepository, linkHealing As LinkHealing.ILinkHealingRepository)
        _repository = repository
        _linkHealing = linkHealing
    End Sub

    Public Function GetLatestVersionAsync(docId As String, Optional silent As Boolean = False) As Task(Of LatestVersionFile) Implements IDms.GetLatestVersionAsync
        LinkHealing.DmsPathValidator.Validate(docId)
        Return _linkHealing.GetLatestVersionAsync(docId, silent)
    End Function
End Class

''' <summary>
''' The library as the other libraries create it (diDMDMSLib): Init connects it to SharePoint
''' Online, iDMS gives the DMS.
''' </summary>
Public Class iDMSLibPublic
    Private gDms As IDms

    Public Function Init() As Boolean
        gDms = New Dms(New SharePointDmsRepository(),
                       New LinkHealing.LinkHealingRepository(BelreVo.Office.Productivity.Core.Clients.SharePointOnline.SharePointOnlineFactories.CreateSharePointOnlineClient()))
        Return True
    End Function

    Public Function iDMS() As IDms
        Return gDms
    End Function
End Class
