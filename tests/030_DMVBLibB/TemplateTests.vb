Imports System.IO
Imports System.IO.Compression
Imports Xunit

''' <summary>
''' The PresLink templates installed with the program (an archive named in OnlineComponents.ini)
''' are copied into the user's templates folder once for each version of the library.
''' </summary>
<Collection("User folders")>
Public Class TemplateTests
    Inherits UserFolders

    Private Shared ReadOnly RequiredFiles As String() = {"PresLink Chart Gallery.xlsx", "Standard Colors.potx", "Standard Shapes.potx", "Standard Slides.potx"}

    <Fact>
    Public Sub TheDefaultTemplatesAreExtractedOnceForTheLibrarysVersion()
        ' The archive holds the required files under "Default Template/", and each file contains
        ' its own name so that a re-extraction can be told apart from a user's edit.
        Dim archive = Path.Combine(DataFolder, "Templates.zip")
        Using zip = ZipFile.Open(archive, ZipArchiveMode.Create)
            For Each name In RequiredFiles
                Using writer As New StreamWriter(zip.CreateEntry("Default Template/" & name).Open())
                    writer.Write(name)
                End Using
            Next
        End Using
        ' A section for the archive is appended to the fixture's ini, giving the archive's path.
        File.AppendAllLines(Path.Combine(DataFolder, "OnlineComponents.ini"), {"[22C7A910-F355-4AA1-8552-08E5B96C14A3]", "PATH=" & archive})
        ' The files land in a Default Template folder under the user's PresLink templates path.
        Dim defaultTemplate = Path.Combine(New iFileLocations().PresLinkLocalTemplatesPath, "Default Template")

        DefaultTemplateManager.CopyTemplatesFromBackup()

        Assert.All(RequiredFiles, Sub(name) Assert.True(File.Exists(Path.Combine(defaultTemplate, name))))
        ' The first extraction also records the library's version in TemplateVersion.txt.
        Assert.Equal("1.0.0.0", File.ReadAllText(Path.Combine(defaultTemplate, "TemplateVersion.txt")))

        File.WriteAllText(Path.Combine(defaultTemplate, "Standard Colors.potx"), "the user's own")
        ' With the same version recorded, a second run leaves the user's edited file alone.
        DefaultTemplateManager.CopyTemplatesFromBackup()
        Assert.Equal("the user's own", File.ReadAllText(Path.Combine(defaultTemplate, "Standard Colors.potx")))

        File.WriteAllText(Path.Combine(defaultTemplate, "TemplateVersion.txt"), "0.9.0.0")
        ' An older recorded version makes the run extract again, overwriting the edit with the
        ' archive's content.
        DefaultTemplateManager.CopyTemplatesFromBackup()
        Assert.Equal("Standard Colors.potx", File.ReadAllText(Path.Combine(defaultTemplate, "Standard Colors.potx")))
    End Sub
End Class
