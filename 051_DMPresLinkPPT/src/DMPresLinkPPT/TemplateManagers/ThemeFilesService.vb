' Copies template theme files into Office's per-user themes folder and records each copied file's
' path, relative to the Themes folder, in ThemeFiles.xml under the local root. That list is the
' only record of which user theme files came from templates: WriteThemeFilesList rebuilds it,
' PickOffStrayThemeFiles prunes entries whose template theme is gone, and CleanUpThemeFiles
' deletes every listed copy and the list itself. Deletions use only listed names, so unlisted
' files in the user folder are left alone.
Imports System.Web
Imports EvtaTra.Utilities
Imports Microsoft.Office.Core
Imports DMVBLibB.Interfaces
Imports Newtonsoft.Json

Namespace DMPresLinkPPT.TemplateManagers
<CodeAnalysis.ExcludeFromCodeCoverage>
Partial Public Class ThemeFilesService
    Implements IThemeFilesService

    Private ReadOnly _templatesFileLocations As ITemplatesFileLocations
    Private ReadOnly _iXml As DMVBLibB.iXML
    Private ReadOnly _iFile As DMVBLibB.iFile

    Public Sub New(templatesFileLocations As ITemplatesFileLocations, iXml As DMVBLibB.iXML, iFile As DMVBLibB.iFile)
        _templatesFileLocations = templatesFileLocations
        _iXml = iXml
        _iFile = iFile
    End Sub

    Private Const ThemeFilesListName As String = "ThemeFiles.xml"

    ''' <summary>
    ''' Office's folder of the user's document themes, where template themes are copied.
    ''' </summary>
    Private Shared ReadOnly Property UserThemesPath As String
        Get
            Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), mConst.dmMSThemesFolder)
        End Get
    End Property

    Private ReadOnly Property ThemeFilesListPath As String
        Get
            Return IO.Path.Combine(_templatesFileLocations.PresLinkLocalRootPath, ThemeFilesListName)
        End Get
    End Property

    ''' <summary>
    ''' Deletes the theme files that the list names from the user's themes folder, and the list.
    ''' </summary>
    Public Sub CleanUpThemeFiles() Implements IThemeFilesService.CleanUpThemeFiles
        ' Each delete logs and swallows its own error, so one locked file does not stop the rest;
        ' the list is removed only after the loop.
        For Each themeFile As String In ReadThemeFilesXml()
            DeleteUserThemeFile(themeFile)
        Next
        If IO.File.Exists(ThemeFilesListPath) Then IO.File.Delete(ThemeFilesListPath)
    End Sub

    ''' <summary>
    ''' Deletes the listed theme files whose template theme is gone, and keeps the rest listed.
    ''' </summary>
    Public Sub PickOffStrayThemeFiles() Implements IThemeFilesService.PickOffStrayThemeFiles
        ' Existence is checked against the local templates' Themes folder, so the relative names
        ' stored by WriteThemeFilesList must resolve there.
        Dim templateThemesPath = IO.Path.Combine(_templatesFileLocations.PresLinkLocalTemplatesPath, "Themes")
        Dim kept As New List(Of String)
        For Each themeFile As String In ReadThemeFilesXml()
            If IO.File.Exists(IO.Path.Combine(templateThemesPath, themeFile)) Then
                kept.Add(themeFile)
            Else
                DeleteUserThemeFile(themeFile)
            End If
        Next
        ' The list is rewritten with the survivors; with no list file the loop is empty and an
        ' empty list is written.
        SaveThemeFilesList(kept)
    End Sub

    ''' <summary>
    ''' Copies the themes under templatePath\Themes into the user's themes folder and lists them.
    ''' </summary>
    Public Sub WriteThemeFilesList(templatePath As String) Implements IThemeFilesService.WriteThemeFilesList
        Dim templateThemesPath = IO.Path.Combine(templatePath, "Themes")
        Dim themeFiles As New List(Of String)
        If IO.Directory.Exists(templateThemesPath) Then
            For Each fullName As String In IO.Directory.GetFiles(templateThemesPath, "*", IO.SearchOption.AllDirectories)
                ' Example: with templateThemesPath T\Themes and file T\Themes\Sub\a.thmx,
                ' Substring leaves \Sub\a.thmx and TrimStart gives Sub\a.thmx.
                Dim relativeName = fullName.Substring(templateThemesPath.Length).TrimStart(IO.Path.DirectorySeparatorChar, "/"c)
                Dim target = IO.Path.Combine(UserThemesPath, relativeName)
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(target))
                IO.File.Copy(fullName, target, True)
                themeFiles.Add(relativeName)
            Next
        End If
        ' The new list replaces the old one rather than merging, so copies named only in the
        ' earlier list stop being tracked.
        SaveThemeFilesList(themeFiles)
    End Sub

    Public Function ReadThemeFilesXml() As String() Implements IThemeFilesService.ReadThemeFilesXml
        If Not IO.File.Exists(ThemeFilesListPath) Then Return New String() {}
        ' Only ThemeFile children of the root are read; malformed XML throws out of this method
        ' uncaught.
        Return Xml.Linq.XDocument.Load(ThemeFilesListPath).Root.Elements("ThemeFile").Select(Function(e) e.Value).ToArray()
    End Function

    Private Sub SaveThemeFilesList(themeFiles As IEnumerable(Of String))
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(ThemeFilesListPath))
        Call New Xml.Linq.XDocument(New Xml.Linq.XElement("ThemeFiles", themeFiles.Select(Function(f) New Xml.Linq.XElement("ThemeFile", f)))).Save(ThemeFilesListPath)
    End Sub

    Private Shared Sub DeleteUserThemeFile(themeFile As String)
        Try
            Dim fullName = IO.Path.Combine(UserThemesPath, themeFile)
            If IO.File.Exists(fullName) Then IO.File.Delete(fullName)
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

End Class
End Namespace
