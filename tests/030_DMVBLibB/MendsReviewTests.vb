Imports System.ComponentModel
Imports System.IO
Imports Xunit

''' <summary>
''' The hot key list's sort and the file times the library reads.
''' </summary>
Public Class MendsReviewTests

    <Fact>
    Public Sub AnAscendingHotKeySortStaysAscendingAfterADescendingOneIsMade()
        Dim ascending As New HotkeyComparer(ListSortDirection.Ascending)
        Dim descending As New HotkeyComparer(ListSortDirection.Descending)
        Dim altKey As New HotkeyModel With {.HotKey = "Alt X"}
        Dim ctrlKey As New HotkeyModel With {.HotKey = "Ctrl X"}

        Assert.True(ascending.Compare(altKey, ctrlKey) < 0)
        Assert.True(descending.Compare(altKey, ctrlKey) > 0)
    End Sub

    <Fact>
    Public Sub AFilesLastWriteTimeIsTheTimeItWasWrittenNotLastRead()
        Dim fileName = Path.GetTempFileName()
        Try
            Dim written = New DateTime(2020, 1, 2, 3, 4, 5, DateTimeKind.Utc)
            File.SetLastWriteTimeUtc(fileName, written)
            File.SetLastAccessTimeUtc(fileName, written.AddDays(100))
            Dim times As Models.FileDateTimeInfo = Nothing

            Assert.True(New Infrastructure.FileInfoAbstractions().TryGetFileTime(fileName, times))
            Assert.Equal(written, times.LastWriteTime)
        Finally
            File.Delete(fileName)
        End Try
    End Sub
End Class
