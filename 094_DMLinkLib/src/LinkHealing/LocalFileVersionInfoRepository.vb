' Lists the files with a given extension in a directory and describes each one by name, basename
' and last-modified time for version lookups.
Imports System.Diagnostics.CodeAnalysis
Imports DMVBLibB

Namespace LinkHealing

	<ExcludeFromCodeCoverage>
	Friend Class LocalFileVersionInfoRepository
		Implements ILocalFileVersionInfoRepository

		Private Shared Function CreateVersionFileInfo(path As String, filename As String) As FileVersionInfo
			Dim fullname As String = DMVBLibB.iString.MakeFullName(filename, path)
			Dim base As String
			Dim lastModified As DateTime
			Call oString.ParseFileFullName(fullname, "", "", True, base)

			Call oFile.GetFileTime(fullname, DateTime.MinValue, lastModified, DateTime.MinValue)

			Return New FileVersionInfo(filename, base, lastModified)
		End Function

		Private Function GetFilesInDirectory(path As String, fileExtension As String) As IEnumerable(Of FileVersionInfo) Implements ILocalFileVersionInfoRepository.GetFilesInDirectory
			' This check runs eagerly, before any enumeration, because the method is not an
			' iterator.
			If Not IO.Directory.Exists(path) Then Throw New InvalidOperationException($"Directory does not exist or is inaccessible: {path}")

			Dim result As IEnumerable =
				CType(iFile.DirContents(path, False, fileExtension, False, True), IEnumerable)

			If result Is Nothing Then
				Return Enumerable.Empty(Of FileVersionInfo)()
			End If

			' Select is deferred, so each file's basename and timestamp are read only when the
			' caller enumerates the result, and again on every re-enumeration.
			Return result.Cast(Of String)().Select(Function(filename) CreateVersionFileInfo(path, filename))
		End Function
	End Class

End Namespace
