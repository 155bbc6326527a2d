' Reports the web address of Office documents held in SharePoint Online and logs checkout
' attempts, using late-bound calls on the Office objects it is given. TryExtractDocumentUrl asks
' OfficeDocURL for a cURI built from the document's FullName and hands back its unescaped text.
Imports System.Runtime.InteropServices
Imports EvtaTra.Utilities.Logger

Friend Class SharePointDmsRepository
    Implements IDmsRepository

    Public Sub New()

    End Sub

#Region "Implementation of IDmsRepository"

    ''' <summary>
    ''' Exceptions thrown while reading the document are logged and turned into False with a null
    ''' string in rDocumentUrl.
    ''' </summary>
    Public Function TryExtractDocumentUrl(ByVal doc As Object, <Out> ByRef rDocumentUrl As String) As Boolean _
        Implements IDmsRepository.TryExtractDocumentUrl
        Dim documentUri As cURI

        Try
            ' SharePoint Online
            If OfficeDocURL(doc, documentUri) Then
                rDocumentUrl = documentUri.URIUnencoded
                Return True
            End If

            rDocumentUrl = vbNullString
            Return False

        Catch ex As Exception
            LogError(ex)
            rDocumentUrl = vbNullString
            Return False
        End Try
    End Function

#End Region

#Region "Checkout"

    ''' <summary>
    ''' The logged result is whatever doc.CanCheckIn() returns when doc is given; only when doc is
    ''' Nothing does it reflect whether the checkout calls threw.
    ''' </summary>
    Private Sub TryCheckOut(docs As Object, doc As Object, docId As String)
        Dim canCheckOut As Boolean = True
        Try
            If docs.CanCheckOut(docId) Then
                docs.CheckOut(docId)
            End If
        Catch
            canCheckOut = False
        End Try

        If doc IsNot Nothing Then
            canCheckOut = doc.CanCheckIn()
        End If
        LogInfo("Attempting checkout. Result: " & IIf(canCheckOut, "checked out", "not checked out"))
    End Sub

#End Region


    ''' <summary>
    ''' The web address of an Office document opened from SharePoint Online (its FullName), in
    ''' rURI; False for a document on a disk or a share.
    ''' </summary>
    Private Function OfficeDocURL(ByVal doc As Object, ByRef rURI As cURI) As Boolean
        Dim fullName As String = CStr(doc.FullName)
        ' Only names that GetURIType classifies as a URL count; drive, UNC and unknown paths
        ' return False and leave rURI untouched.
        If cURI.GetURIType(fullName) <> cURI.dmURIType.dmURITypeURL Then Return False
        rURI = New cURI(fullName)
        Return True
    End Function
End Class
