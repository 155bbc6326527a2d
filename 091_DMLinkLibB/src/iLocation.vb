Imports System.Text.RegularExpressions
Imports mshtml
Imports BrataRex
Imports SDMUtilities
Imports DMUtilities.SDM
Imports SDMUtilities.Models.MavenURLNotations
Imports EvtaTra.Utilities

''' <summary>
''' This stores the information for the location to a source/destination document
''' </summary>
Public Class iLocation

    Private Const gcOpenFrameInfo As String = "{"

    Private Const gcCloseFrameInfo As String = "}"

    Private Const gcOpenDMSVers As String = "["

    Private Const gcCloseDMSVers As String = "]"

    Private Const gcFrameDelim As String = "@"

#Region " Get Parent Window Name "

    'for GetParentWindowName, the .name property of the window will fail
    'occasionally. in that case, ignore the error and return a null
    'string, so it won't matter whether an error is generated when we try to
    'open a DMS library login window.
    <DebuggerStepThrough()>
    Private Function GetParentWindowName(doc As HTMLDocument) As String
        Dim sName As String
        Try
            ' DebuggerStepThrough keeps the debugger from stopping in this method when the name
            ' lookup throws.
            sName = doc.parentWindow.name
        Catch ex As Exception
            Logger.LogWarning("Problem happened when trying to get the parent window name of HTMLDocument", ex, 3)
            sName = ""
        End Try
        GetParentWindowName = sName
    End Function

#End Region

#Region " Normalize Protocols "

    Private Shared Function NormalizeToHttp(vURL As String)
        Return Regex.Replace(vURL, "^https://", "http://", RegexOptions.IgnoreCase)
    End Function

#End Region

#Region " HTML Doc Information Extraction "

    Public Sub HTMLDocInfo(vHTMLDoc As mshtml.HTMLDocument,
                           Optional ByRef rDocBodyStart As String = "",
                           Optional ByRef rDocSize As Integer = 0,
                           Optional ByRef rFullInnerText As String = "",
                           Optional ByRef rLenOfDocBodyStart As Integer = 0)
        HTMLDocInfo(vHTMLDoc, rDocBodyStart, rDocSize, rFullInnerText, rLenOfDocBodyStart)
    End Sub

#End Region

End Class
