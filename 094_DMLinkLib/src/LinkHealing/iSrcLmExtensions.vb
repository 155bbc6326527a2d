' Adds a check that a link's file name equals the latest version's filename, meaning the link
' already points at the newest version.
Imports DMVBLibB
Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Models

Namespace LinkHealing
	Public Module iSrcLmExtensions
		<System.Runtime.CompilerServices.Extension>
		Public Function IsLatestVersion(srcLm As iSrcLM, latestVersionFile As LatestVersionFile) As Boolean
			Return srcLm.FileName = latestVersionFile.LatestVersionFilename
		End Function
	End Module
End Namespace
