Imports System.Runtime.InteropServices

Namespace Interfaces

    ''' <summary>
    ''' For dependency injection and unit testing, these methods offer signatures which
    ''' mimic those in .NET's File and Directory classes, but are designed to pull
    ''' file/dir details from a cloud object model (OM), which may have a more performant
    ''' type of API than what we may get from .NET classes.
    ''' </summary>
    Public Interface IFileInfoAbstractions
        ''' <summary>
        ''' For the specified (LibreApps) cloud sub-tenant, check to see if the 
        ''' path reference a directory or file.
        ''' </summary>
        ''' <param name="path"></param>
        ''' <returns></returns>
        Function FileOrDirectoryExists(ByVal path As String) As Boolean

        ''' <summary>
        ''' Get the file/dir details: creation time and last modification time.
        ''' </summary>
        ''' <param name="fileFullName"></param>
        ''' <param name="rFileDateTimeInfo"></param>
        ''' <returns>False if not able to be determined; otherwise true</returns>
        Function TryGetFileTime(ByVal fileFullName As String, <Out()> ByRef rFileDateTimeInfo As Models.FileDateTimeInfo) As Boolean
    End Interface
End Namespace
