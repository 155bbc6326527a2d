' Checks planned new file paths against files already held in virtual folders by comparing bare
' file names without regard to case. New paths are de-duplicated first, then pooled with every
' folder's files. The first returned element lists file names that occur more than once in that
' pool. The second lists new full paths whose file name occurs exactly once.
Imports System.IO
Imports System.Runtime.CompilerServices

Namespace DMPresLinkPPT.Extensions

    Public Module cVirtualFoldersExtensions
        <Extension()>
        Public Function FindNewUniqueFullNamesAndDuplicateFilenames(virtualFolders As IEnumerable(Of cVirtualFolder), newFileFullNames As IEnumerable(Of String)) _
               As (unique As IEnumerable(Of String), duplicates As IEnumerable(Of String))
            If virtualFolders Is Nothing Then virtualFolders = Enumerable.Empty(Of cVirtualFolder)
            If newFileFullNames Is Nothing Then newFileFullNames = Enumerable.Empty(Of String)

            ' Identical new paths collapse here, but a new path that equals an existing folder
            ' file still counts twice and is reported as a shared name.
            Dim newFileFullNamesSet = newFileFullNames.ToHashSet()

            Dim totalFilenamesGrouped = virtualFolders.
                    SelectMany(Function(folder) folder.Files).
                    Concat(newFileFullNamesSet).
                    GroupBy(AddressOf Path.GetFileName, StringComparer.OrdinalIgnoreCase)

            ' For example, "a\x.pptx" in a folder plus new "b\X.PPTX" gives one group of two, so
            ' "x.pptx" lands under True.
            Dim filenamesGroupedByUniqueness = totalFilenamesGrouped.ToLookup(Function(grouping) grouping.Count > 1)

            ' Only new paths pass the filter, so files that are unique only because they already
            ' exist in a folder are left out.
            Return (
                filenamesGroupedByUniqueness(True).Select(Function(grouping) grouping.Key),
                filenamesGroupedByUniqueness(False).SelectMany(Function(grouping) grouping).Where(Function(fullPath) newFileFullNamesSet.Contains(fullPath))
            )
        End Function
    End Module
End Namespace
