Imports System.Runtime.CompilerServices
Imports System.Web
Imports DMVBLibB
Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Models

Namespace DMPresLinkPPT.Extensions
    Public Module TemplateDirDriveItemExtensions

        ''' <summary>
        ''' Gets the file name of a <paramref name="driveItem"/>.<paramref name="FullUrl"/> after it gets url-decoded.
        ''' </summary>
        ''' <param name="driveItem">The drive item.</param>
        ''' <returns></returns>
        ''' <remarks>
        ''' <para>
        ''' In many applications 'FullUrl' encodes reserved characters in URL as "%XX" sequences.
        ''' For example, a file named "Some Company - Document.docx" is encoded as "Some%20Company%20-%20Document.docx".
        ''' </para>
        ''' <para>
        ''' This function get the target file name from 'FullUrl' by the following steps:
        ''' <list type="number">
        ''' <item>Convert "%XX" sequences into actual characters.</item>
        ''' <item>Resolves the target file name.</item>
        ''' </list>
        ''' </para>
        ''' </remarks>
        <Extension()>
        Public Function GetUrlDecodedFileName(driveItem As TemplateDirDriveItem) As String
            ' Returns Nothing, not an empty string, for a missing item or a blank address.
            If driveItem Is Nothing OrElse String.IsNullOrWhiteSpace(driveItem.FullUrl) Then
                Return Nothing
            End If

            ' UrlDecode also turns "+" into a space, so a literal plus sign in the address comes
            ' back as a space in the file name.
            Return oDMVBLib.iString.StripPath(HttpUtility.UrlDecode(driveItem.FullUrl), "", False)
        End Function
    End Module
End Namespace
