Namespace DMPresLinkPPT.TemplateManagers.TemplateFiles
Public Class TemplateFile
    Inherits TemplateFileBase

    Private ReadOnly _shouldCopyImages As Boolean

    Public Sub New(ByVal clientPath As String, ByVal clientLastModified As DateTime?, ByVal existsInClient As Boolean, ByVal shouldCopyImages As Boolean)
        MyBase.New(clientPath, clientLastModified, existsInClient)
        Me._shouldCopyImages = shouldCopyImages
    End Sub

    ''' <summary>
    ''' A rule that returns a value is final and the server time is ignored. For example, a matching
    ''' Theme Colors path is downloaded every time. Order matters: for "Themes\Theme Colors\x.xml"
    ''' the Themes rule would give False, because "Themes" is not the direct parent there.
    ''' </summary>
    Public Overrides Function ShouldDownloadFromServer(ByVal serverLastModified As Date) As Boolean
        ' The templates are stored at "root_update_path"\<OSVersion>\Themes\PowerPoint_"bit_version"\Theme Colors
        ' 'clientPath' is the local path to the file we are processing
        ' The path is broken into its components, which are investigated in order to make some decision about the file.
        ' The code below goes through the various scenarios until one matches.
        ' First rule matched wins
        Dim clientPathParts As String() = Me.LocalPath.Split(New String() {"/", "\"}, StringSplitOptions.RemoveEmptyEntries)

        ' Is this the <OSVersion>\Themes\PowerPoint_"bit_version"\Theme Colors.xml file?
        '   then need to download it
        Dim decision = IsValidThemeColorsFile(clientPathParts)
        If decision.HasValue Then Return decision.Value

        ' Is this the <OSVersion>\Themes\PowerPoint_"bit_version"\Theme Fonts.xml file?
        '   then need to download it
        decision = IsValidThemeFontsFile(clientPathParts)
        If decision.HasValue Then Return decision.Value

        ' Is this the <OSVersion>\Themes\PowerPoint_"bit_version"\Theme Effects.xml file?
        '   then need to download it
        decision = IsValidThemeEffectsFile(clientPathParts)
        If decision.HasValue Then Return decision.Value

        ' Is this the <OSVersion>\Themes\PowerPoint_"bit_version"\*.thmx file?
        '   then need to download it
        decision = IsValidThemeFile(clientPathParts)
        ' Any path with a "Themes" segment is decided here. Later rules only see paths without
        ' one.
        If decision.HasValue Then Return decision.Value

        'Is this the <OSVersion>\Themes\PowerPoint_"bit_version"\Images\*.* files?
        ' then check the bShouldCopyImages flag
        decision = IsValidImageFile(clientPathParts, Me._shouldCopyImages)
        ' With the images option off, every path containing an "Images" segment is refused here,
        ' whatever its time.
        If decision.HasValue Then Return decision.Value

        'Finally check last write time of file
        Return Me.ShouldDownloadFile(serverLastModified)
    End Function

    Private Shared Function IsValidThemeColorsFile(items As String()) As Boolean?
        Return DownloadRuleIsSatisfied(items, "Theme Colors", 1, "Themes")
    End Function

    Private Shared Function IsValidThemeFontsFile(items As String()) As Boolean?
        Return DownloadRuleIsSatisfied(items, "Theme Fonts", 1, "Themes")
    End Function

    Private Shared Function IsValidThemeEffectsFile(items As String()) As Boolean?
        Return DownloadRuleIsSatisfied(items, "Theme Effects", 1, "Themes")
    End Function

    Private Shared Function IsValidThemeFile(items As String()) As Boolean?
        Return DownloadRuleIsSatisfied(items, "Themes")
    End Function

    Private Shared Function IsValidImageFile(items As String(), shouldCopyImages As Boolean) As Boolean?
        Return DownloadRuleIsSatisfied(items, "Images", 2, shouldCopyFiles:=shouldCopyImages)
    End Function

    ''' <summary>
    ''' Returns Nothing when targetFolder is not among the path segments, meaning the rule does not
    ''' apply. Otherwise it returns True or False. Matching is case-insensitive and uses the first
    ''' occurrence only.
    ''' </summary>
    Private Shared Function DownloadRuleIsSatisfied(items As String(),
                                                    targetFolder As String,
                                                    Optional downloadDepth As Integer = 1,
                                                    Optional requiredParentFolder As String = Nothing,
                                                    Optional shouldCopyFiles As Boolean? = Nothing) As Boolean?
        ' Make sure we know what OS branch the file item belongs to
        Dim index = Array.FindIndex(items, Function(x) String.Equals(x, targetFolder, StringComparison.OrdinalIgnoreCase))
        If index = -1 Then Return Nothing

        ' A False copy flag refuses the file before any depth check.
        If shouldCopyFiles.HasValue AndAlso (Not shouldCopyFiles.Value) Then Return False

        If Not String.IsNullOrWhiteSpace(requiredParentFolder) Then
            Dim requiredParentIndex = Array.FindIndex(items, Function(x) String.Equals(x, requiredParentFolder, StringComparison.OrdinalIgnoreCase))
            ' The required parent must sit immediately before the target segment.
            If requiredParentIndex = -1 OrElse (index - requiredParentIndex <> 1) Then Return False
        End If

        ' For {"Win10","Themes","Theme Colors","Blue.xml"} with depth 1, levels are {2}, and
        ' "Theme Colors" at index 2 gives True. Depth 2 allows {2,1}, so a file may sit directly
        ' in the target folder or one subfolder below it.
        Dim downloadLevels = Enumerable.Range(1, downloadDepth).Select(Function(level) items.Length - 1 - level).ToArray()
        Return downloadLevels.Contains(index)
    End Function

End Class
End Namespace
