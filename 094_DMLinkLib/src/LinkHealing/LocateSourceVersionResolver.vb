' Decides whether a linked source should be redirected to another version file, and to which.
' ResolveFileVersion first honours a choice already stored on the source file; otherwise
' GetLatestVersionFile asks the link healer and turns a DMS failure or a refused SharePoint
' sign-in into tuple fields instead of exceptions. When a newer version exists and the call is not
' silent, ResolveLatestVersionFromPrompt shows the prompt and may store the user's choice on the
' source file, so later calls for the same file skip both the lookup and the prompt. Every path
' returns a result type plus an optional FileVersionUpdates, where Nothing means keep the current
' file.
Option Explicit On
Option Strict On

Imports DMLinkLib.LinkHealing
Imports DMVBLibB
Imports DMVBLibB.Extensions
Imports EvtaTra.Utilities

Namespace LinkHealing
    Partial Public Class LocateSourceVersionResolver
        Implements ILocateSourceVersionResolver

        ''' <summary>
        ''' Key under which the source's UID, or its full path, is added to the usage properties.
        ''' </summary>
        Private Const PresLinkSourceFullPathLogFieldName As String = "presLinkSourceFullPath"

        Private ReadOnly _linkHealer As ILinkHealer
        Private ReadOnly _latestVersionFilePrompt As ILatestVersionFilePrompt
        Private ReadOnly _cancelledAuthenticationHandler As ISharePointCancelledAuthenticationHandler
        Private ReadOnly _sharePointOnlineSettings As BelreVo.Office.Productivity.Core.Interfaces.SharePointOnline.ISharePointOnlineSettings


        Public Sub New(ByVal linkHealer As ILinkHealer,
                       ByVal latestVersionFilePrompt As ILatestVersionFilePrompt,
                       ByVal cancelledAuthenticationHandler As ISharePointCancelledAuthenticationHandler,
                       ByVal sharePointOnlineSettings As BelreVo.Office.Productivity.Core.Interfaces.SharePointOnline.ISharePointOnlineSettings)

            _linkHealer = linkHealer
            _latestVersionFilePrompt = latestVersionFilePrompt
            _cancelledAuthenticationHandler = cancelledAuthenticationHandler
            _sharePointOnlineSettings = sharePointOnlineSettings

        End Sub

        Public Function ResolveFileVersion(ByVal srcLm As iSrcLM,
                                           ByVal srcFile As iSrcFile,
                                           ByVal forRefresh As Boolean,
                                           ByVal applyDoNotPromptAgain As Action,
                                           Optional silent As Boolean = False) As (LinkHealingResultType, FileVersionUpdates) _
            Implements ILocateSourceVersionResolver.ResolveFileVersion

            If srcLm Is Nothing Then Throw (New ArgumentNullException(NameOf(srcLm)))
            If srcFile Is Nothing Then Throw (New ArgumentNullException(NameOf(srcFile)))
            If applyDoNotPromptAgain Is Nothing Then Throw (New ArgumentNullException(NameOf(applyDoNotPromptAgain)))

            ' The lookup happens only while no alternate name is stored and prompting is not
            ' turned off for this file; otherwise the stored choice decides without calling the
            ' link healer.
            If String.IsNullOrEmpty(srcFile.AltFileName) AndAlso srcFile.DontPromptAltFileName = False Then
                Dim version = GetLatestVersionFile(srcLm, silent)

                ' A locate failure takes precedence over everything else and is still returned as
                ' ContinueOperation, so the caller carries on and reads ErrorLocateResult from the
                ' updates.
                If version.Item2.HasValue Then
                    Return (LinkHealingResultType.ContinueOperation, New FileVersionUpdates(version.Item2.Value))
                ElseIf version.Item3.HasValue Then
                    ' Only Cancel stops the operation; any other handler choice carries on without
                    ' SharePoint healing.
                    If version.Item3.Value = SharePointAuthenticationCancelledLinkHealingResultType.Cancel Then
                        Return (LinkHealingResultType.CancelOperation, Nothing)
                    Else
                        Return (LinkHealingResultType.ContinueWithoutSharePointLinkHealing, Nothing)
                    End If
                Else
                    Dim latestVersionFile = version.Item1

                    If latestVersionFile Is Nothing Then
                        Return (LinkHealingResultType.ContinueOperation, Nothing)
                    ElseIf Not (srcLm.IsLatestVersion(latestVersionFile)) Then
                        If silent = True Then
                            Return (LinkHealingResultType.ContinueOperation, Nothing)
                        Else
                            Return ResolveLatestVersionFromPrompt(srcLm, srcFile, latestVersionFile, forRefresh, applyDoNotPromptAgain)
                        End If

                    Else
                        Return (LinkHealingResultType.ContinueOperation, Nothing)
                    End If
                End If
            Else
                ' An alternate name redirects even when DontPromptAltFileName is also set; with no
                ' alternate, the file stays as it is.
                If String.IsNullOrEmpty(srcFile.AltFileName) Then
                    Return (LinkHealingResultType.ContinueOperation, Nothing)
                Else
                    Return (LinkHealingResultType.ContinueOperation, New FileVersionUpdates(srcFile.AltFileName))
                End If
            End If

        End Function

        ''' <summary>
        ''' Logs usage, shows the prompt and applies the answer, and a cancel returns before
        ''' anything on srcFile changes. With ApplyToAll, choosing the original name or none sets
        ''' DontPromptAltFileName, while any other name is stored as AltFileName. For example,
        ''' choosing Deck_v2.pptx stores that name, and the next ResolveFileVersion for this file
        ''' returns FileVersionUpdates(Deck_v2.pptx) straight away.
        ''' </summary>
        Private Function ResolveLatestVersionFromPrompt(ByVal srcLm As iSrcLM,
                                                        ByVal srcFile As iSrcFile,
                                                        ByVal latestVersionFile As BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Models.LatestVersionFile,
                                                        ByVal forRefresh As Boolean,
                                                        ByVal applyDoNotPromptAgain As Action) As (LinkHealingResultType, FileVersionUpdates)

            LogActionIdAsUsage(srcLm)

            Dim values = _latestVersionFilePrompt.ShowLatestVersionFilePrompt(srcLm.DisplayPath, srcLm.FileName, latestVersionFile, forRefresh)

            If values.IsCancelled.GetValueOrDefault() Then
                Return (LinkHealingResultType.CancelOperation, Nothing)
            End If
            If values.ApplyToAll.GetValueOrDefault() Then
                If String.IsNullOrEmpty(values.Filename) OrElse
                   values.Filename = srcLm.FileName Then
                    srcFile.DontPromptAltFileName = True
                Else
                    srcFile.AltFileName = values.Filename
                End If
            End If
            ' What DoNotPromptAgain turns off is left to the caller's action.
            If values.DoNotPromptAgain.GetValueOrDefault() Then
                applyDoNotPromptAgain.Invoke()
            End If
            ' The returned update does not depend on ApplyToAll: an empty answer or the original
            ' name keeps the current file.
            If String.IsNullOrEmpty(values.Filename) OrElse
               values.Filename = srcLm.FileName Then
                Return (LinkHealingResultType.ContinueOperation, Nothing)
            Else
                Return (LinkHealingResultType.ContinueOperation, New FileVersionUpdates(values.Filename))
            End If

        End Function

        ''' <summary>
        ''' Usage logging is best effort: any failure is logged and swallowed so the prompt still
        ''' appears.
        ''' </summary>
        Private Shared Sub LogActionIdAsUsage(ByVal srcLm As iSrcLM)
            Try
                Dim templatingUsageProperties = GetTemplatingUsageProperties(srcLm)
                Logger.LogActionIdAsUsage("UpdateLink.Versioning", templatingUsageProperties)
            Catch ex As Exception
                Logger.LogError("Failed to log usage for UpdateLink.Versioning", ex)
            End Try
        End Sub

        ''' <summary>
        '''   gets the templating usage properties
        ''' </summary>
        ''' <param name="srcLm"></param>
        ''' <returns></returns>
        Private Shared Function GetTemplatingUsageProperties(ByVal srcLm As iSrcLM) As Dictionary(Of String, String)
            If srcLm Is Nothing Then
                Return Nothing
            End If

            ' A blank FileUID falls back to the file name joined with the path, so the field still
            ' identifies the source.
            Dim fileUid = srcLm.FileUID
            If String.IsNullOrWhiteSpace(fileUid) Then
                fileUid = iString.MakeFullName(srcLm.FileName, srcLm.Path)
            End If

            Dim props = srcLm.UriInfo.ToUsageProperties()
            ' Add throws if the UriInfo properties already hold this key; LogActionIdAsUsage then
            ' logs that failure instead of the usage.
            props.Add(PresLinkSourceFullPathLogFieldName, fileUid)
            Return props
        End Function


        ''' <summary>
        ''' DMLinkLibB's dmLocateResult.dmLocateDMSNA: the document management system did not answer.
        ''' </summary>
        Private Const dmLocateDMSNA As Integer = 46

        ''' <summary>
        ''' Asks the link healer for the source's latest version: Item1 the version (Nothing when
        ''' none is known), Item2 the locate result when the DMS failed, Item3 the user's choice
        ''' when SharePoint sign-in was needed and not given (no prompt when silent or while the
        ''' prompt is turned off: healing goes on without SharePoint).
        ''' </summary>
        Private Function GetLatestVersionFile(ByVal srcLm As iSrcLM, ByVal silent As Boolean) As (BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Models.LatestVersionFile, Integer?, SharePointAuthenticationCancelledLinkHealingResultType?)
            Try
                ' Blocking through GetAwaiter().GetResult() rethrows the task's exception as it is
                ' rather than wrapped in an AggregateException, which lets the sign-in catch below
                ' match it.
                Return (_linkHealer.GetLatestVersionFileAsync(srcLm, silent).GetAwaiter().GetResult(), Nothing, Nothing)
            Catch ex As BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Exceptions.SharePointOnlineAuthenticationCanceledException
                Logger.LogWarning("SharePoint Online sign-in was not given: " & ex.Message)
                If silent OrElse Not _sharePointOnlineSettings.IsFailedSharePointAuthenticationLinkHealingPromptEnabled() Then
                    Return (Nothing, Nothing, SharePointAuthenticationCancelledLinkHealingResultType.ContinueWithoutSharePointLinkHealing)
                End If
                ' The handler's answer is passed through unchanged as Item3.
                Return (Nothing, Nothing, _cancelledAuthenticationHandler.HandleCancelledAuthentication())
            Catch ex As Exception
                Logger.LogError("Failed to find the latest version of " & srcLm.FileName, ex)
                ' Any other exception is reported as the DMS-not-answering result rather than
                ' rethrown.
                Return (Nothing, dmLocateDMSNA, Nothing)
            End Try
        End Function
    End Class
End Namespace
