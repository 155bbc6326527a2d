Imports EvtaTra.Utilities
Imports DMVBLibB.Models
Imports DMVBLibB.iString

''' <summary>
''' Rewrites inconsistent fields of a link row in place.
''' </summary>
Public Module SrcLmRepairer
    Public Sub Repair(ByVal srcLm As iSrcLM)
        ' Or, not OrElse, so all three repairs run even after one succeeds. Each logs its own
        ' errors and returns False, so one failure does not stop the others.
        Dim didRepair As Boolean = RepairVersionFileUID(srcLm) Or
                                RepairFileUid(srcLm) Or
                                RemoveSharePointMask(srcLm)

        ' A usage action is logged only when at least one repair reports a change.
        If didRepair Then Logger.LogUsageAction(New UriInfoUsageAction(New DMUtilities.Models.ActionId("RalroMex", "RepairSrcLm"), SrcLmUriInfo.Create(srcLm.Path)))
    End Sub

    ''' <summary>
    ''' Some versions had a bug where rows would have bad FileUID's, here we repair it if it needs it.
    ''' </summary>
    ''' <param name="srcLm"></param>
    Private Function RepairVersionFileUID(ByVal srcLm As iSrcLM) As Boolean
        Try
            Dim aFilePath As String
            Dim aFileName As String
            ' This applies only to DMS rows whose FileUID is a URL and that have a file name.
            If srcLm.IsDmsFile AndAlso DMUtilities.Win.PathIsURL(srcLm.FileUID) AndAlso Not String.IsNullOrWhiteSpace(srcLm.FileName) Then
                SplitFileFullName(srcLm.FileUID, aFilePath, aFileName)
                ' The comparison ignores case, so a UID that differs only in case is left as it
                ' is.
                If Not String.Equals(srcLm.FileName, aFileName, StringComparison.OrdinalIgnoreCase) Then
                    ' The folder from the old UID is kept and the current file name is put in its
                    ' place.
                    srcLm.FileUID = MakeFullName(srcLm.FileName, aFilePath)
                    Return True
                End If
            End If
        Catch ex As Exception
            Logger.LogError(Err.Description, ex)
            Return False
        End Try
        Return False
    End Function

    ''' <summary>
    ''' If an imported row's FileUID is blank, it means that it was pasted as a value row from the "copy values only" ribbon button.
    ''' Users shuold not be pasting anything other than the values.
    ''' START: DM Tracker Issue 10966
    ''' Repaired by setting the FileUID to the FileName-OriginalPath
    ''' This is for rows other than DMS files - ie non-cdb and non-nonDms files
    ''' </summary>
    ''' <param name="srcLm"></param>
    ''' <remarks></remarks>
    Private Function RepairFileUid(ByVal srcLm As iSrcLM) As Boolean
        Try
            ' For non-DMS rows with a FilePathOrUrl path and a blank FileUID, FileUID is rebuilt
            ' from FileName and Path and reported as repaired.
            If srcLm.IsDmsFile Then Return False
            If Not String.IsNullOrWhiteSpace(srcLm.FileUID) Then Return False
            If {SrcLmUriType.Other, SrcLmUriType.Invalid}.Contains(SrcLmUriInfo.Create(srcLm.Path).UriType) Then Return False

            srcLm.FileUID = MakeFullName(srcLm.FileName, srcLm.Path)
            Return True
        Catch ex As Exception
            Logger.LogError(Err.Description, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' We no longer want to keep set the path as SharePoint. Instead we treat it like a normal file path.
    ''' So if we see that the path is still set as "SharePoint", we strip that off.
    ''' (Due to a bug in the Link to URL functionality, we had to set the path to "SharePoint" to get rows to work)
    ''' </summary>
    Private Function RemoveSharePointMask(ByVal srcLm As iSrcLM) As Boolean

        Try
            ' The whole path must equal the mask value, ignoring case.
            If srcLm.IsDmsFile AndAlso String.Equals(srcLm.Path, "SharePoint", StringComparison.OrdinalIgnoreCase) Then
                SplitFileFullName(srcLm.FileUID, srcLm.Path, "")
                Return True
            End If
        Catch ex As Exception
            Logger.LogError(Err.Description, ex)
            Return False
        End Try
        Return False
    End Function

End Module
