Imports System.IO
Imports Xunit

''' <summary>
''' The library's file checks, its XML reader and a source file's record as it is saved.
''' </summary>
<Collection("User folders")>
Public Class FilesAndXmlTests
    Inherits UserFolders

    <Fact>
    Public Sub AWritableFolderIsReportedWritableAndTheTestFileIsRemoved()
        ' CanWriteFile checks by writing in the folder; the next line shows that the file it wrote
        ' is gone, leaving only the ini the fixture made.
        Assert.True(New iFile().CanWriteFile(DataFolder))
        Assert.Equal({"OnlineComponents.ini"}, Directory.GetFiles(DataFolder).Select(Function(f) Path.GetFileName(f)))
    End Sub

    <Fact>
    Public Sub ASourceFileReplacedByAnOpenFileIsSavedWithTheOpenFilesUidBesideItsPaths()
        ' With the conflict resolved as ctChangeToOpenFile, the record is written with the open
        ' file's path and uid instead of its own.
        Dim source As New iSrcFile With {.FileName = "Model.xlsx", .FileUID = "C:\Old\Model.xlsx", .PathActive = "C:\Old",
                                         .LocateResultFileLevel = iEnum.dmFileLevelConflictType.ctChangeToOpenFile,
                                         .PathOfOpenConflictFile = "C:\Open", .FileUIDOfOpenConflictFile = "C:\Open\Model.xlsx"}

        Dim saved As New iSrcFile
        Assert.True(saved.LoadXML(source.WriteXML("PresLink", "1")))
        Assert.Equal("C:\Open", saved.PathActive)
        Assert.Equal("C:\Open\Model.xlsx", saved.FileUID)
    End Sub

    <Fact>
    Public Sub NodesThatCannotBeReadGiveAnEmptyListNotTheLastOnesRead()
        Dim reader As New iXML()
        reader.GetTopXMLNode("", "<Data><Key/><Key/></Data>")
        Assert.Equal(2, reader.gNodes("Key").Count)

        ' After ClearAll, the lookup gives an empty list, not the two nodes read before.
        reader.ClearAll()
        Assert.Empty(reader.gNodes("Key"))
    End Sub

    <Fact>
    Public Sub AFilesLastWriteTimeIsTheTimeItWasWrittenNotLastRead()
        Dim fileName = Path.GetTempFileName()
        Try
            Dim written = New DateTime(2020, 1, 2, 3, 4, 5, DateTimeKind.Utc)
            File.SetLastWriteTimeUtc(fileName, written)
            ' The access time is moved 100 days past the write time, so reading the wrong time
            ' would fail the check.
            File.SetLastAccessTimeUtc(fileName, written.AddDays(100))
            Dim times As Models.FileDateTimeInfo = Nothing

            Assert.True(New Infrastructure.FileInfoAbstractions().TryGetFileTime(fileName, times))
            Assert.Equal(written, times.LastWriteTime)
        Finally
            File.Delete(fileName)
        End Try
    End Sub
End Class
