' Gathers file-system helpers: picking files and folders through a cloud picker dialog or Windows
' Forms dialogs, copying, moving and deleting files and folders, listing folders with the legacy
' Dir function, reading and setting timestamps, probing read and write rights, turning mapped
' drive letters into network paths, and bumping the version number in a file name. Most methods
' catch exceptions, log them through Logger and return an empty, False or Nothing value, so
' callers must test the result; IncrementFilenameVersion rethrows, and GetUncName throws on an
' empty drive letter. Several methods build on one another: the cloud folder prompts share
' PromptForCloudFolderDriveItem, the open-file prompts share PromptForOpenFiles, MoveFile chains
' FileExists, ReadFromBinaryFile, PreparePath and WriteToBinaryFile, FastCopy and CopyFolder3 rely
' on FileAMoreRecent, and UseUNCs relies on GetUncName.
Imports System.Windows.Forms
Imports BrataRex
Imports DMUtilities
Imports DMUtilities.Win
Imports DMVBLibB.iString
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports EvtaTra.Utilities
Imports BelreVo.Security.Authorization
Imports BrataRex.FilePicker.Models

Partial Public Class iFile
    ''' <summary>
    ''' A folder under Program Files; PromptForLocalFolderFullName treats a start folder equal to
    ''' this value the same as no start folder.
    ''' </summary>
    Public Shared ReadOnly DefaultRootDir As String =
    System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "RalroMex")
    Private gAccessLocations As New Collection

    Private gFileStream As IO.FileStream
    ''' <summary>
    ''' Shows the picker in file view and returns what it reports once Show returns; a Nothing
    ''' result and any exception both give an empty sequence, so callers need no Nothing check.
    ''' </summary>
    Public Shared Function GetOpenFilesForCloud(parentWindowHandle As IntPtr,
                                         ByVal defaultFilePath As String,
                                         ByVal fileExtFilter As String,
                                         Optional ByVal vMultiSelect As Boolean = False) As IEnumerable(Of PickedDriveItem)
        Try
            Dim wnd As New FilePicker.FilePickerDialog(parentWindowHandle, defaultFilePath, fileExtFilter, vMultiSelect, FilePicker.ViewType.Files)
            wnd.Show()

            If wnd.PickedItems Is Nothing Then Return Enumerable.Empty(Of PickedDriveItem)()

            Return wnd.PickedItems
        Catch ex As Exception
            Logger.LogError(ex)
            Return Enumerable.Empty(Of PickedDriveItem)()
        End Try
    End Function

    ''' <summary>
    ''' Maps each picked item to its FullPathUrl. Select is lazy, so the mapping runs when the
    ''' caller enumerates the result; only the picker call itself runs inside this Try.
    ''' </summary>
    Public Shared Function GetOpenFilesFullNameForCloud(parentWindowHandle As IntPtr,
                                                 defaultFilePath As String,
                                                 fileExtFilter As String,
                                                 Optional vMultiSelect As Boolean = False) As IEnumerable(Of String)
        Try
            Return GetOpenFilesForCloud(parentWindowHandle, defaultFilePath, fileExtFilter, vMultiSelect).Select(Function(item) item.FullPathUrl)
        Catch ex As Exception
            Logger.LogError(ex)
            Return Enumerable.Empty(Of String)
        End Try
    End Function

    ''' <summary>
    ''' Returns String.Empty, not Nothing, on cancel, on a picker error, or when the picked item has
    ''' no URL.
    ''' </summary>
    Public Shared Function PromptForCloudFolderFullName(parentWindowHandle As IntPtr,
                                         Optional ByVal defaultFilePath As String = "") As String
        Dim selectedItem = PromptForCloudFolderDriveItem(parentWindowHandle, defaultFilePath)

        If selectedItem?.FullPathUrl IsNot Nothing Then
            Return selectedItem.FullPathUrl
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Folder view with no filter and no multi-select, so at most the first picked item matters;
    ''' cancel or a logged error gives Nothing.
    ''' </summary>
    Public Shared Function PromptForCloudFolderDriveItem(parentWindowHandle As IntPtr,
                                         Optional ByVal defaultFilePath As String = "") As PickedDriveItem
        Try
            Dim wnd As New FilePicker.FilePickerDialog(parentWindowHandle, defaultFilePath, String.Empty, False, FilePicker.ViewType.Folders)
            wnd.Show()
            Return wnd.PickedItems?.FirstOrDefault()
        Catch ex As Exception
            Logger.LogError(ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Shows a FolderBrowserDialog through GetFolder and cleans the chosen path with
    ''' mDOM.oString.Trim0 and Trim; cancel gives "", because GetFolder returns "" then.
    ''' </summary>
    Function PromptForLocalFolderFullName(Optional ByVal vOwner As Object = Nothing,
                                          Optional ByVal vStartDir As String = Nothing,
                                          Optional ByVal vTitle As String = "BelreVo -- Choose Folder",
                                          Optional ByVal vPrompt As String = "Please select a folder:"
                                         ) As String

        Try
            ' When no start folder is given, or the Program Files default is given, start under
            ' the configured root, e.g. "D:\Apps" becomes "D:\Apps\RalroMex". An empty root leaves
            ' the start folder empty.
            If vStartDir Is Nothing Or vStartDir = DefaultRootDir Then
                vStartDir = mDOM.oFileLocations.RalroMexRootPath
                If (vStartDir <> "") Then
                    vStartDir = vStartDir & "\"
                    vStartDir = vStartDir & ("RalroMex")
                End If
            End If
            Dim tmp As String
            ' 0 converts to False; passed as IncludeNewFolderButton, so the dialog shows no New
            ' Folder button.
            Dim X As Boolean = 0
            tmp = GetFolder(vStartDir, vTitle, X)
            Return Trim(mDOM.oString.Trim0(tmp))
        Catch ex As Exception
            Logger.LogError(ex)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' The copy reads the whole source into memory and writes it out, rather than renaming, so it
    ''' also works between drives. The target folder is the text up to the last backslash:
    ''' "C:\a\b.txt" gives InStrRev 5 and folder "C:\a\". A target without a backslash yields "",
    ''' which PreparePath rejects, so the result is False. Any runtime error jumps to failed:, where
    ''' the function ends and returns its default, False.
    ''' </summary>
    Function MoveFile(vFromFileFullName As String, vToFileFullName As String, Optional vCopy As Boolean = False) As Boolean
        ' "Move" a file
        ' If vCopy is set "move" with data copy and retain existing file
        On Error GoTo failed

        If vFromFileFullName = "" Or vToFileFullName = "" Then Return False
        If FileExists(vFromFileFullName) = False Then Return False
        Dim bytes() As Byte
        Call ReadFromBinaryFile(vFromFileFullName, bytes)
        'read a source file
        If PreparePath(Left$(vToFileFullName, DMInStrRev(vToFileFullName, "\"))) = False Then Return False
        'make sure all the containing folders are created
        Call WriteToBinaryFile(vToFileFullName, bytes)
        'write a copy of the file to the dest folder
        If vCopy = False Then If vFromFileFullName <> "" Then Kill(vFromFileFullName)
        'delete the source file
        Return True

failed:
    End Function

    ''' <summary>
    ''' Returns the three times in UTC. A missing file gives False and leaves the ByRef values
    ''' untouched; a caught exception is logged and the function also returns its default False.
    ''' </summary>
    Function GetFileTime(fileFullName As String,
                         Optional ByRef rCreationTime As DateTime = Nothing,
                         Optional ByRef rLastWriteTime As DateTime = Nothing,
                         Optional ByRef rLastAccessTime As DateTime = Nothing) As Boolean
        Try
            Dim x As FileInfo = New FileInfo(fileFullName)

            If Not x.Exists Then
                Return False
            End If

            rCreationTime = x.CreationTimeUtc
            rLastWriteTime = x.LastWriteTimeUtc
            rLastAccessTime = x.LastAccessTimeUtc

            Return True
        Catch ex As Exception
            Logger.LogError("Failed to get fileTime: ", ex)
        End Try
    End Function

    ''' <summary>
    ''' Nothing for a DateTime is DateTime.MinValue, so an omitted argument, or MinValue passed in,
    ''' leaves that timestamp unchanged; the others are written as UTC.
    ''' </summary>
    Function SetFileTime(vFileFullName As String,
                        Optional vCreationTime As DateTime = Nothing,
                        Optional vLastWriteTime As DateTime = Nothing,
                        Optional vLastAccessTime As DateTime = Nothing) As Boolean
        Try
            Dim x As FileInfo = New FileInfo(vFileFullName)

            If Not x.Exists Then
                Return False
            End If

            If vCreationTime <> Nothing Then
                x.CreationTimeUtc = vCreationTime
            End If

            If vLastWriteTime <> Nothing Then
                x.LastWriteTimeUtc = vLastWriteTime
            End If

            If vLastAccessTime <> Nothing Then
                x.LastAccessTimeUtc = vLastAccessTime
            End If

            Return True
        Catch ex As Exception
            Logger.LogError("Failed to Set fileTime: ", ex)
        End Try
    End Function

    ''' <summary>
    ''' Both framework checks return False for Nothing or "", so such input gives False rather than
    ''' an exception.
    ''' </summary>
    Shared Function FileExists(ByVal vPathOrFileFullName As String) As Boolean
        ' Returns true for an existing file as well as for an existing directory
        Return System.IO.File.Exists(vPathOrFileFullName) OrElse System.IO.Directory.Exists(vPathOrFileFullName)
    End Function

    ''' <summary>
    ''' ExtractBasenameFromFilename is applied to fileName only, never to baseName, so baseName must
    ''' already be a bare base name to match.
    ''' </summary>
    Public Shared Function HasSameBaseName(fileName As String,
                                    baseName As String,
                                    Optional ByVal vExtractBaseName As Boolean = True) As Boolean
        Return (If(vExtractBaseName, ExtractBasenameFromFilename(fileName), fileName) = baseName)
    End Function

    Public Shared Function HasSameFileExtension(fileName As String,
                                    fileExtension As String) As Boolean
        ' Case is ignored, so extensions that differ only in letter case count as the same.
        Return String.Equals(fileName.FileExt, fileExtension, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns an Object that is either a zero-based String array or Nothing; Nothing covers a
    ''' missing folder, a folder with no matching entries and any runtime error. A filter of ".txt"
    ''' on "C:\d" builds the pattern "C:\d\*.txt"; with no filter the bare folder path lists every
    ''' entry.
    ''' </summary>
    Shared Function DirContents(vDirPath As String,
                         Optional vGetSubDirs As Boolean = False,
                         Optional vFileExtFilter As String = "",
                         Optional vReturnFullNames As Boolean = False,
                         Optional vInclReadOnlyFiles As Boolean = True,
                         Optional vInclHiddenFiles As Boolean = False,
                         Optional vInclSystemFiles As Boolean = False) As Object ' array
        'if dir is a file name then nothing is returned
        'if fileExtFilter then only files of that type are returned
        Dim file_attributes As Integer, onefilename As String
        ' Stays Nothing until the first match, which is why an empty folder gives Nothing rather
        ' than an empty array.
        Dim list
        On Error GoTo failed

        If System.IO.Directory.Exists(vDirPath) = False Then Return Nothing
        ' GetAttr returns the attribute bits; the vbDirectory bit confirms the path is a folder,
        ' not a file.
        If Not BitTest(GetAttr(vDirPath), vbDirectory) Then Return Nothing
        'make sure the passed name is the name of a directory

        If vGetSubDirs Then
            ' With the Directory attribute Dir still returns plain files as well, so the loop
            ' re-checks each entry's attributes and keeps only folders.
            file_attributes = FileAttribute.Directory
        Else
            'createing the filters for the files should be the same for folders for consistency
            If vInclReadOnlyFiles Then file_attributes = file_attributes Or FileAttribute.ReadOnly
            If vInclHiddenFiles Then file_attributes = file_attributes Or FileAttribute.Hidden
            If vInclSystemFiles Then file_attributes = file_attributes Or FileAttribute.System
            'Note that specifying a filter of vbReadOnly, for example, means that the results
            'will include all these files as well as READWRITE files
            'There is no means of forcing to not include other attributes
        End If
        ' The trailing backslash matters because each entry name is appended straight onto
        ' vDirPath for GetAttr and for full names.
        If Right(vDirPath, 1) <> "\" Then vDirPath = vDirPath & "\"
        Dim localDirPath As String
        If vFileExtFilter = "" Then localDirPath = vDirPath Else localDirPath = vDirPath & "*" & vFileExtFilter
        ' Dir with a pattern starts an enumeration and Dir() with no argument continues that same
        ' one, so any other Dir call made while this loop runs would replace the enumeration.
        onefilename = Dir(localDirPath, file_attributes)
        While onefilename <> ""
            If onefilename <> "." And onefilename <> ".." Then        'only interested in dir entries under the current one
                If vGetSubDirs = False Or BitTest(GetAttr(vDirPath & onefilename), vbDirectory) Then
                    ' The array grows one slot per kept entry by ReDim Preserve, which copies the
                    ' existing elements each time.
                    If IsNothing(list) Then ReDim list(0) Else ReDim Preserve list(UBound(list) + 1)
                    If vReturnFullNames = True Then list(UBound(list)) = vDirPath & onefilename Else list(UBound(list)) = onefilename
                End If
            End If
            onefilename = Dir()
        End While

        Return (list)

failed:
        Return Nothing
    End Function

    ''' <summary>
    ''' vPartialFilename is a path plus a name prefix: "C:\d\rep" with ".csv" lists entries matching
    ''' "C:\d\rep*.csv". Returns bare names as an Object array, or Nothing when nothing matches or
    ''' an error jumps to failed:.
    ''' </summary>
    Function GetFileList(vPartialFilename As String, vFileExtension As String)
        Dim vFileName As String
        Dim fileList
        On Error GoTo failed

        vFileName = Dir(vPartialFilename & "*" & vFileExtension)
        While vFileName <> ""
            If vFileName <> "." And vFileName <> ".." Then        'only interested in dir entries under the current one
                If IsNothing(fileList) Then ReDim fileList(0) Else ReDim Preserve fileList(UBound(fileList) + 1)
                fileList(UBound(fileList)) = vFileName
            End If
            vFileName = Dir()
        End While
        GetFileList = fileList

failed:
    End Function

    ''' <summary>
    ''' Overwrites the file, creating it when absent.
    ''' </summary>
    Sub WriteToFile(vFileFullName As String, vText As String)
        WriteToFile2(vFileFullName, vText, False)
    End Sub

    ''' <summary>
    ''' Enumerates connected and then remembered disk resources with WNetOpenEnum and
    ''' WNetEnumResource, reading NETRESOURCE records out of a 16 KB unmanaged buffer. It returns
    ''' the remote name of the first resource whose local name starts with the drive letter, or ""
    ''' when none does. An error inside one scope is logged and the next scope is still searched.
    ''' </summary>
    Public Shared Function GetUncName(vDriveLetter As String) As String
        If String.IsNullOrEmpty(vDriveLetter) Then Throw New ArgumentNullException("vDriveLetter")
        ' Only the first character is kept: "Z:\Decks" is searched as "Z".
        vDriveLetter = vDriveLetter(0)

        Dim hEnum As IntPtr
        Dim x As IntPtr
        Dim nRes As Integer

        Dim scopes As RESOURCE_SCOPE() = {RESOURCE_SCOPE.CONNECTED, RESOURCE_SCOPE.REMEMBERED}
        For Each scope In scopes
            Try
                hEnum = IntPtr.Zero
                ' The buffer and the handle belong to one scope; hEnum is reset first so the
                ' Finally block closes only a handle opened in this pass.
                x = Marshal.AllocHGlobal(16384)
                nRes = Win.WNetOpenEnum(scope, RESOURCE_TYPE.DISK, RESOURCE_USAGE.UNKNOWN, Nothing, hEnum)
                If nRes <> 0 Then Throw New ApplicationException("Win.WNetOpenEnum failed with code " & nRes)

                If hEnum = IntPtr.Zero Then Throw New ApplicationException("Failed to obtain Win.netresource via Win.WNetOpenEnum")

                Do
                    ' A count of -1 asks for as many entries as fit; bufferSize is reset on each
                    ' pass because the call can change it.
                    Dim cnt As Integer = -1
                    Dim bufferSize As Integer = 16384
                    nRes = Win.WNetEnumResource(hEnum, cnt, x, bufferSize)
                    ' A nonzero result, including the one that means no more entries, ends this
                    ' scope.
                    If nRes <> 0 Or cnt < 1 Then Exit Do

                    Dim ptr = x
                    Dim netRes As NETRESOURCE

                    For i As Integer = 0 To cnt - 1
                        netRes = CType(Marshal.PtrToStructure(ptr, GetType(NETRESOURCE)), NETRESOURCE)
                        ' Usage bit 2 marks a container resource; scanning of this scope stops
                        ' there, since containers are not opened.
                        If (CType(netRes.dwUsage, Int32) And 2) = 2 Then
                            Logger.LogWarning("Container resource found in GetUncName. Enumerating through container resources not supported.")
                            Exit Do
                        End If

                        ' A local name such as "Z:" matches the drive letter "Z" regardless of
                        ' case.
                        If Not String.IsNullOrEmpty(netRes.lpLocalName) AndAlso netRes.lpLocalName.StartsWith(vDriveLetter, StringComparison.OrdinalIgnoreCase) Then
                            Return netRes.lpRemoteName
                        End If

                        ' Records sit one after another in the buffer, so the pointer advances by
                        ' the marshalled structure size.
                        ptr += Marshal.SizeOf(netRes)
                    Next
                Loop

            Catch ex As Exception
                Logger.LogError(ex)
            Finally
                ' Runs even after the Return inside the loop, so the buffer is freed and the
                ' handle closed on every exit.
                If x <> IntPtr.Zero Then Marshal.FreeHGlobal(x)
                If hEnum <> IntPtr.Zero Then nRes = Win.WNetCloseEnum(hEnum)
            End Try
        Next
        Return ""
    End Function

    <DebuggerStepThrough>
    Public Shared Function IsFileAlreadyOpen(ByVal vFullName As String) As Boolean

        Try
            Using fs = IO.File.Open(vFullName, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None)
            End Using
            Return False

        Catch ioEx As System.IO.IOException
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Tests writability by opening, or creating, a file in the folder. The generated name comes
    ''' from iGUID.Gen, so the probe file should not clash with an existing one. A missing folder or
    ''' any failure to open gives False.
    ''' </summary>
    Public Function CanWriteFile(vPath As String, Optional vFileName As String = "") As Boolean
        If Not Directory.Exists(vPath) Then
            CanWriteFile = False
            Exit Function
        End If

        Dim vFullName As String
        If Not String.IsNullOrEmpty(vFileName) Then
            vFullName = vPath + "\" + vFileName
        Else
            vFullName = vPath + "\" + iGUID.Gen()
        End If

        Dim obj As FileStream
        Try
            ' OpenOrCreate creates the file when it is absent. A named file remains afterward;
            ' a generated test file is removed.
            obj = New FileStream(vFullName, FileMode.OpenOrCreate, FileAccess.ReadWrite)

            If obj IsNot Nothing Then
                obj.Dispose()
                If String.IsNullOrEmpty(vFileName) Then TryKill(vFullName)
                CanWriteFile = True
                Exit Function
            Else
                CanWriteFile = False
                Exit Function

            End If
        Catch ex As Exception
            CanWriteFile = False
            Exit Function
        End Try

    End Function

    <DebuggerStepThrough>
    Public Shared Function TryKill(path As String) As Boolean
        Try
            Kill(path)
            Return True
        Catch ex As Exception
            Logger.LogDebug(ex.Message, Nothing, 3)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads only the owner part of the security descriptor as a probe; any failure, including a
    ''' missing path, gives False.
    ''' </summary>
    Private Function HasAccess(ByVal vValidPathOrFileFullName As String) As Boolean
        Try
            File.GetAccessControl(vValidPathOrFileFullName, Security.AccessControl.AccessControlSections.Owner)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds one to the digits at the end of the name, keeping the extension. For "Report12", the
    ''' backward scan meets "t" at index 5, so the digits start at 6, and "12" becomes "13", giving
    ''' "Report13". Int drops leading zeros, so "v007" gives "v8". A name made only of digits, such
    ''' as "42", becomes "43". When isNewWorkbook is set, or SplitFileName2 finds no numeric part,
    ''' "_v1" is appended instead, so "Report" gives "Report_v1" and that name later gives
    ''' "Report_v2".
    ''' </summary>
    Public Shared Function IncrementFilenameVersion(filename As String,
                                                    isNewWorkbook As Boolean) As String
        Try
            If String.IsNullOrEmpty(filename) Then Throw New ArgumentNullException(NameOf(filename))

            Dim fileExt = filename.FileExt
            filename = filename.StripFileExt2()
            Dim NumericPart As String = "", BasenamePart As String = ""
            SplitFileName2(filename, BasenamePart, NumericPart)
            If Not isNewWorkbook AndAlso NumericPart <> "" Then
                Dim tmp
                Dim value = 0
                ' Scans from the last character backward; value ends as the index of the first
                ' trailing digit, and stays 0 when every character is a digit.
                For i As Integer = Len(filename) - 1 To 0 Step -1
                    If IsNumeric(filename.Substring(i, 1)) = False Then
                        'i + 1 because that is where the string will finally end.
                        value = i + 1

                        Exit For
                    End If
                Next
                tmp = Int(filename.Substring(value))
                tmp = tmp + 1
                Return filename.Substring(0, value) + CStr(tmp) + fileExt
            Else
                Return filename + "_v1" + fileExt
            End If
        Catch ex As Exception
            Logger.LogError(ex)
            ' Rethrows after logging, unlike most methods here, so callers see the failure.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The ByRef parameters are only read, never changed. Cancel gives "".
    ''' </summary>
    Private Shared Function GetFolder(Optional ByRef StartFolder As String = "",
                                Optional ByRef Title As String = "Please select a folder:",
                                Optional ByRef IncludeNewFolderButton As Boolean = False) As String

        Using openDialog As New FolderBrowserDialog

            With openDialog
                .SelectedPath = StartFolder
                .Description = Title
                .ShowNewFolderButton = IncludeNewFolderButton


                If .ShowDialog() = Windows.Forms.DialogResult.OK Then
                    Return .SelectedPath
                Else
                    Return ""
                End If
            End With
        End Using
    End Function

    ''' <summary>
    ''' Copies only when the source is newer than the target or the target is missing, so False
    ''' means either skipped or failed. With vBackupOld an existing target is first copied beside
    ''' itself with ".OLD" added: "C:\t\a.dll" gives "C:\t\a.dll.OLD".
    ''' </summary>
    Public Shared Function FastCopy(vSourcePath As String, vTargetPath As String, vFileName As String, Optional vBackupOld As Boolean = False) As Boolean
        Try
            Dim sourceFileFullName As String = System.IO.Path.Combine(vSourcePath, vFileName)
            Dim targetFileFullName As String = System.IO.Path.Combine(vTargetPath, vFileName)
            Dim targetFileFullNameBackup As String = targetFileFullName & ".OLD"

            If Not FileAMoreRecent(sourceFileFullName, targetFileFullName) Then Return False

            If vBackupOld AndAlso FileExists(targetFileFullName) Then FileCopy(targetFileFullName, targetFileFullNameBackup)
            FileCopy(sourceFileFullName, targetFileFullName)
            Return True
        Catch ex As Exception
            Logger.LogError("There was an error copying over the file from the source path to the target path.", ex, 4)
            Logger.LogError(String.Format("There was an error copying over {0} from {1} to {2}.", vFileName, vSourcePath, vTargetPath))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Makes up to five recursive delete attempts back to back, with no pause between them; after
    ''' the fifth failure it only logs a warning, so callers can't tell from this call whether the
    ''' folder is gone.
    ''' </summary>
    Public Shared Sub DeleteDirectory(vDirectory As String)
        Try
            If Not Directory.Exists(vDirectory) Then Return
            Dim deleteDirTries As Integer = 1

            Do
                If SafelyDeleteDirectoryTree(vDirectory) Then
                    Exit Sub
                Else
                    Logger.LogWarning($"Failed to delete directory on try {deleteDirTries}.")
                    If deleteDirTries = 5 Then
                        Logger.LogWarning("The limit to delete the directory has been reached.")
                    End If
                End If

                deleteDirTries += 1
            Loop Until deleteDirTries > 5
        Catch ex As Exception
            Logger.LogError("There was an error deleting the directory", ex)
        End Try
    End Sub

    Public Shared Function IsPathContainingSubfolder(path As String, targetName As String) As Boolean

        ' Splits on both slash kinds and drops empty parts, then compares whole components
        ' ignoring case: "C:\Data\Temp\x.txt" contains "temp", but "Temporary" does not match
        ' "temp". The drive and the file name count as components too.
        Return path.Split({"\"c, "/"c}, System.StringSplitOptions.RemoveEmptyEntries).Any(Function(component) String.Equals(component, targetName, StringComparison.OrdinalIgnoreCase))
    End Function

    <DebuggerStepThrough>
    Private Shared Function SafelyDeleteDirectoryTree(vDirectory As String) As Boolean
        Try
            Directory.Delete(vDirectory, True)
            Return True
        Catch
            Return False
        End Try
    End Function


    ''' <summary>
    ''' With vIsFileName, whether the name holds no character a file name can't; else whether the
    ''' folder exists.
    ''' </summary>
    Public Shared Function PathIsValid(vPath As String, Optional vIsFileName As Boolean = False) As Boolean
        If String.IsNullOrEmpty(vPath) Then Return False
        ' The invalid file-name characters include both slashes, so "a\b.txt" counts as invalid
        ' here.
        If vIsFileName Then Return vPath.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) < 0
        Return Directory.Exists(vPath)
    End Function

    ''' <summary>
    ''' Delegates to iString.StripPath, passing rFileName through so the caller receives it.
    ''' </summary>
    Public Function StripPath(vFullName As String, Optional ByRef rFileName As String = "", Optional vReturnName As Boolean = False) As String
        Return iString.StripPath(vFullName, rFileName, vReturnName)
    End Function

    ''' <summary>
    ''' Whether the first file is newer than the second, or the second is missing; False when the
    ''' first is missing.
    ''' </summary>
    Public Shared Function FileAMoreRecent(vFileA As String, vFileB As String) As Boolean
        If Not File.Exists(vFileA) Then Return False
        If Not File.Exists(vFileB) Then Return True
        ' Compares UTC times, so a daylight-saving change does not flip the result; equal times
        ' give False.
        Return File.GetLastWriteTimeUtc(vFileA) > File.GetLastWriteTimeUtc(vFileB)
    End Function

    Shared Sub ReadFromBinaryFile(vFileFullName As String, ByRef rBytes() As Byte)
        ' Loads the whole file into memory; a missing file throws.
        rBytes = File.ReadAllBytes(vFileFullName)
    End Sub

    Shared Sub WriteToBinaryFile(vFileFullName As String, vBytes() As Byte)
        ' Nothing is written as a zero-length file instead of failing.
        File.WriteAllBytes(vFileFullName, If(vBytes, New Byte() {}))
    End Sub

    Sub WriteToFile2(vFileFullName As String, vText As String, vAppend As Boolean)
        ' Both calls create the file when absent; appending adds to the end without a line break.
        If vAppend Then File.AppendAllText(vFileFullName, vText) Else File.WriteAllText(vFileFullName, vText)
    End Sub

    ''' <summary>
    ''' Creates the folder and those it lies in; False when it can't.
    ''' </summary>
    Shared Function PreparePath(vPath As String) As Boolean
        Try
            If String.IsNullOrEmpty(vPath) Then Return False
            ' CreateDirectory succeeds when the folder already exists, so the call is safe to
            ' repeat.
            Directory.CreateDirectory(vPath)
            Return True
        Catch ex As Exception
            Logger.LogError(ex)
            Return False
        End Try
    End Function

    Shared Function BitTest(vValue As Integer, vBit As Integer) As Boolean
        ' Any shared bit counts, so a mask of several bits means "any of them".
        Return (vValue And vBit) <> 0
    End Function

    Shared Function DMInStrRev(vString As String, vFind As String) As Integer
        ' Gives the one-based position of the last match, 0 when absent: "C:\a\b.txt" and "\" give
        ' 5.
        Return InStrRev(vString, vFind)
    End Function

    ''' <summary>
    ''' The path with its mapped drive letter replaced by the network path the drive stands for
    ''' ("Z:\Decks" may give "\\server\share\Decks"); other paths come back as given.
    ''' </summary>
    ''' <summary>
    ''' Whether two paths name the same file or folder: case and the kind of slash aside.
    ''' </summary>
    Public Function PathsMatch(vPathA As String, vPathB As String) As Boolean
        ' Normalises slashes and trailing separators only: "C:/Data/" and "c:\data" match.
        ' Relative parts such as "..", short names and mapped drives are not resolved, and Nothing
        ' counts as "".
        Dim normal = Function(p As String) If(p, "").Replace("/"c, "\"c).TrimEnd("\"c)
        Return String.Equals(normal(vPathA), normal(vPathB), StringComparison.OrdinalIgnoreCase)
    End Function

    Public Shared Function UseUNCs(ByVal vPath As String) As String
        ' Only a path with a colon in its second position is looked up; anything else returns
        ' unchanged.
        If String.IsNullOrEmpty(vPath) OrElse vPath.Length < 2 OrElse vPath(1) <> ":"c Then Return vPath
        Dim unc As String = ""
        Try
            unc = GetUncName(vPath)
        Catch ex As Exception
            Logger.LogWarning("No network path for " & vPath & ": " & ex.Message)
        End Try
        ' The remote name's trailing backslash is trimmed and the text after the drive colon
        ' appended: "Z:\a\b.txt" with remote "\\host\vol\" gives "\\host\vol\a\b.txt". An unmapped
        ' drive gives "" and the path returns unchanged.
        Return If(String.IsNullOrEmpty(unc), vPath, unc.TrimEnd("\"c) & vPath.Substring(2))
    End Function
    ''' <summary>
    ''' The names of the folders directly under vDirPath; Nothing when it is not a folder.
    ''' </summary>
    Public Shared Function DirFolders(vDirPath As String) As Collection
        ' The names go into a one-based VB Collection in the order GetDirectories returns them,
        ' which need not be sorted; a folder with no subfolders gives an empty Collection, not
        ' Nothing.
        If Not System.IO.Directory.Exists(vDirPath) Then Return Nothing
        Dim folders As New Collection
        For Each folderPath As String In System.IO.Directory.GetDirectories(vDirPath)
            folders.Add(System.IO.Path.GetFileName(folderPath))
        Next
        Return folders
    End Function

    Public Shared ReadOnly Property MyDocumentsFolderPath As String
        Get
            Return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        End Get
    End Property

    ''' <summary>
    ''' The path vLevels folders above vPath ("C:\a\b\c", 1 gives "C:\a\b").
    ''' </summary>
    Public Shared Function RaisePathLevel(vPath As String, vLevels As Integer) As String
        ' Trailing slashes are trimmed first, so "C:\a\b\" counts like "C:\a\b". GetDirectoryName
        ' of a root returns Nothing, mapped to "": "C:\a" with 2 levels gives "C:\" and then "". A
        ' zero or negative level returns the trimmed path.
        Dim result As String = vPath.TrimEnd("\"c, "/"c)
        For i As Integer = 1 To vLevels
            result = If(System.IO.Path.GetDirectoryName(result), "")
        Next
        Return result
    End Function

    ''' <summary>
    ''' Copies the files of vFromPath (and its folders) to vToPath, each only when it is newer there or
    ''' missing (vOnlyNewer False: every file); the progress bar starts at vProgressStart and moves
    ''' vProgressSteps steps over the copy. False when a file could not be copied.
    ''' </summary>
    Public Shared Function CopyFolder3(vFromPath As String, vToPath As String, vOnlyNewer As Boolean, vProgressBar As ProgressBarWindow, vProgressStart As Double, vProgressSteps As Integer) As Boolean
        Try
            ' The start level is set only when it is above 0, so 0 keeps the bar where it is.
            If vProgressBar IsNot Nothing AndAlso vProgressStart > 0 Then vProgressBar.ProgressLevel = vProgressStart
            Dim files As String() = Directory.GetFiles(vFromPath, "*", SearchOption.AllDirectories)
            ' Number of files per progress update: 250 files over 10 steps update after every 25
            ' files, 10 times; 7 files over 10 steps update after each file, only 7 times.
            ' stepsDone keeps the count at or below vProgressSteps, and 0 steps gives no updates
            ' at all.
            Dim stepEvery As Integer = Math.Max(1, CInt(Math.Ceiling(files.Length / Math.Max(1, vProgressSteps))))
            Dim stepsDone As Integer = 0
            For i As Integer = 0 To files.Length - 1
                ' The relative part is cut at the length of the trimmed source plus the separator:
                ' "C:\src\" trims to "C:\src", so "C:\src\sub\a.txt" gives "sub\a.txt" under
                ' vToPath.
                Dim target As String = Path.Combine(vToPath, files(i).Substring(vFromPath.TrimEnd("\"c, "/"c).Length + 1))
                Directory.CreateDirectory(Path.GetDirectoryName(target))
                ' An exception stops the loop at that file; files already copied stay in place,
                ' and the result is False.
                If Not vOnlyNewer OrElse FileAMoreRecent(files(i), target) Then File.Copy(files(i), target, True)
                If vProgressBar IsNot Nothing AndAlso (i + 1) Mod stepEvery = 0 AndAlso stepsDone < vProgressSteps Then
                    vProgressBar.Update("")
                    stepsDone += 1
                End If
            Next
            Return True
        Catch ex As Exception
            Logger.LogError(String.Format("There was an error copying the folder {0} to {1}.", vFromPath, vToPath), ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True when the folder vPath (or its file vFileName) can't be reached or read; rNoWriteAccess
    ''' tells whether it can't be written.
    ''' </summary>
    Public Shared Function NoAccessRights(vPath As String, vFileName As String, ByRef rNoWriteAccess As Boolean) As Boolean
        ' Preset to True so that every early return and every caught exception also reports no
        ' write access.
        rNoWriteAccess = True
        Dim target As String = If(String.IsNullOrEmpty(vFileName), vPath, Path.Combine(vPath, vFileName))
        Try
            If String.IsNullOrEmpty(vFileName) Then
                If Not Directory.Exists(target) Then Return True
                Directory.GetFileSystemEntries(target)
                ' Listing the entries probes read rights; write access is judged only from the
                ' folder's ReadOnly attribute, not from its access rules.
                rNoWriteAccess = (New DirectoryInfo(target).Attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly
            Else
                If Not File.Exists(target) Then Return True
                ' Opening for reading and closing at once proves the file can be read.
                Using File.OpenRead(target)
                End Using
                rNoWriteAccess = New FileInfo(target).IsReadOnly
            End If
            Return False
        Catch ex As Exception
            Return True
        End Try
    End Function

    ''' <summary>
    ''' The file the user picks in an open-file dialog starting in vDir (vFilter: description and
    ''' patterns, apart by Chr(0) or "|"); "" when cancelled.
    ''' </summary>
    Public Shared Function GetOpenFileFullName(vFileName As String, vDir As String, vFilter As String, Optional vDefaultExt As String = "", Optional vTitle As String = "", Optional vCheckFileExists As Boolean = True) As String
        ' With single selection FileNames holds exactly one name, so element 0 is the choice;
        ' Nothing on cancel becomes "".
        Dim files As Object = PromptForOpenFiles(vFileName, vDir, vFilter, vDefaultExt, vTitle, vCheckFileExists, False)
        Return If(files Is Nothing, "", CStr(files(0)))
    End Function

    ''' <summary>
    ''' As GetOpenFileFullName, the user picking several files: their full names (a String array), or
    ''' Nothing when cancelled.
    ''' </summary>
    Public Shared Function GetOpenFilesFullName(vFileName As String, vDir As String, vFilter As String, Optional vDefaultExt As String = "", Optional vTitle As String = "", Optional vCheckFileExists As Boolean = True) As Object
        Return PromptForOpenFiles(vFileName, vDir, vFilter, vDefaultExt, vTitle, vCheckFileExists, True)
    End Function

    ''' <summary>
    ''' Chr(0) separators become "|", so a filter written "Text (*.txt)" &amp; Chr(0) &amp; "*.txt"
    ''' arrives as "Text (*.txt)|*.txt". Returns every chosen full name, or Nothing when the dialog
    ''' is not confirmed with OK.
    ''' </summary>
    Private Shared Function PromptForOpenFiles(vFileName As String, vDir As String, vFilter As String, vDefaultExt As String, vTitle As String, vCheckFileExists As Boolean, vMultiSelect As Boolean) As String()
        Using openDialog As New OpenFileDialog
            With openDialog
                .FileName = vFileName
                .InitialDirectory = vDir
                .Filter = Replace(vFilter, Chr(0), "|")
                .DefaultExt = vDefaultExt
                .Title = vTitle
                .CheckFileExists = vCheckFileExists
                .Multiselect = vMultiSelect
                If .ShowDialog() = DialogResult.OK Then Return .FileNames
            End With
        End Using
        Return Nothing
    End Function

End Class
