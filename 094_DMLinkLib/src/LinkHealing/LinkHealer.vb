' Finds the latest version of a link's source file, asking the DMS for DMS-managed files and local
' file versioning for all other files.
Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Models
Imports DMVBLibB
Imports System.Threading.Tasks

Namespace LinkHealing

	Friend Class LinkHealer
		Implements ILinkHealer

		Private ReadOnly _dms As DMDMSLib.IDms
		Private ReadOnly _localFileVersioning As ILocalFileVersioning

		Friend Sub New(dms As DMDMSLib.IDms, localFileVersioning As ILocalFileVersioning)

			_dms = dms
			_localFileVersioning = localFileVersioning

		End Sub
		Public Async Function GetLatestVersionFileAsync(srcLm As iSrcLM, Optional silent As Boolean = False) As Task(Of LatestVersionFile) Implements ILinkHealer.GetLatestVersionFileAsync

			If srcLm.IsDmsFile Then
				' Only this branch is asynchronous; silent is passed on to the DMS and is not used
				' for local files.
				Return Await _dms.GetLatestVersionAsync(srcLm.FileUIDToTry, silent)
			Else
				Return _localFileVersioning.GetLatestVersionFile(srcLm)
			End If

		End Function

	End Class

End Namespace
