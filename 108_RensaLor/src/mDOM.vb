' Holds the add-in's process-wide state (host Excel, the VB and Excel library objects, settings
' manager and product registry) and its load sequence. Create stores the host and initialises the
' libraries. It then registers four products as demand-loaded entries, brings the new book and
' sheet template files in line with the sync settings, runs the notification check and sets
' mLib.gLoaded. Each read of a dispatcher property looks its product up by code name and casts its
' iGlobal, returning Nothing on failure. Terminate disposes and removes the products.
#If VBA7 Then
Imports Microsoft.Office.Interop.Excel
#End If

Imports DMVBLibB
Imports DMCoiCom.CoiComHelper

Module mDOM

#Region " Globals "

    Private Class OptimizationSettings
        Public UseComponents As Boolean
        Private Const RegValueUseComponents As String = "UseComponents"
    End Class

    ''' <summary>
    ''' Both sync settings are read first. The alternate startup paths are set when either template
    ''' is synced and reset when neither is, before any file is touched. Example: book sync on and
    ''' sheet sync off sets the paths, syncs Book.xltx if needed and deletes any Sheet.xltx under
    ''' BelreVoXLTX.
    ''' </summary>
    Public Sub EnsureAppropriateTemplateFilesExistIfNeeded()
        Try
            Dim syncNewBook As Boolean = SettingTools.SyncNewBookFile()
            Dim syncNewSheet As Boolean = SettingTools.SyncNewSheetFile()

            If syncNewBook OrElse syncNewSheet Then
                GaldaTro.AltStartupPathUtility.SetAltStartupPaths()
            Else
                GaldaTro.AltStartupPathUtility.ResetAltStartupPaths()
            End If

            DefaultTemplateManager.CopyTemplatesFromBackup()
            RunCheckForTemplateUpdates()

            Dim templateDirectory As String = system.io.Path.Combine(
                HostApp.StartupPath,
                "BelreVoXLTX")
            Dim bookTemplateFile As String = system.io.Path.Combine(
                templateDirectory,
                "Book.xltx")
            Dim sheetTemplateFile As String = system.io.Path.Combine(
                templateDirectory,
                "Sheet.xltx")

            PropagateTemplateFileIfNeeded(syncNewBook, bookTemplateFile, "Book.xltx")
            PropagateTemplateFileIfNeeded(syncNewSheet, sheetTemplateFile, "Sheet.xltx")
        Catch ex As SettingAccessException
            EvtaTra.Utilities.Logger.LogError(ex)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError("An error occurred while ensuring that the needed active template files exist.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Compares the copy at pathToFile with the file of the same name in the active template's
    ''' folder (PresLinkLocalTemplatesPath joined with ActiveTemplateName).
    ''' </summary>
    Private Sub PropagateTemplateFileIfNeeded(useFile As Boolean, pathToFile As String, fileName As String)
        Dim activeTemplateDirectory As String = system.io.Path.Combine(
            oDMVBLib.iFileLocations(False).PresLinkLocalTemplatesPath,
            oDMVBLib.iProduct().ActiveTemplateName()
        )

        Dim activeTemplateFile As String = system.io.Path.Combine(activeTemplateDirectory, fileName)
        If useFile Then
            ' OrElse stops at a missing copy, so FileAMoreRecent is asked only when the copy
            ' exists. SyncTemplate receives the active folder and the file name, not pathToFile.
            If Not system.io.File.Exists(pathToFile) OrElse iFile.FileAMoreRecent(activeTemplateFile, pathToFile) Then
                oDMXLLib.iWorkbook(False).SyncTemplate(activeTemplateDirectory, fileName)
            End If
        Else
            ' With sync off the copy is deleted; when there is no copy, nothing happens.
            If system.io.File.Exists(pathToFile) Then
                system.io.File.Delete(pathToFile)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The active template's files are updated from the template server by PowerPoint's template
    ''' manager (PresLink for PowerPoint); Excel only uses the files it leaves, so nothing is fetched here.
    ''' </summary>
    Private Sub RunCheckForTemplateUpdates()
        EvtaTra.Utilities.Logger.LogInfo("Template updates are checked by PresLink for PowerPoint.")
    End Sub

    Public Sub RunNotificationSystem()

        Try
            ' SettingsPath(False) serves as the notification system's configuration file; any
            ' failure is logged and swallowed, so Create still completes.
            Dim notificationSysConfigFile As String = oDMVBLib.iFileLocations(False).SettingsPath(False)
            Dim notificationSys = New NotificationSystem(notificationSysConfigFile)
            notificationSys.CheckAndNotifyForChanges()
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try

    End Sub

    Public oDMVBLib As iVBLibPublic
    Public oDMXLLib As GaldaTro.iXLLibPublic
    Public SettingsMgr As DMCoiCom.SettingsMgr
    Public CoiDirector As BelreVo.Interop.CoiDirector.ICoiDirectorInternal

    ''' <summary>
    ''' Keyed by product code name. The dispatcher properties use literal names for the lookup, so
    ''' those names must match the code-name constants.
    ''' </summary>
    Public Products As New Dictionary(Of String, diDMApplication)

    Private _HostApp As Microsoft.Office.Interop.Excel.Application

    Private diDMVBLibInstance As diDMVBLib
    Private diDMXLLibInstance As diDMXLLib

#End Region

#Region " Properties "

    Public Property HostApp() As Microsoft.Office.Interop.Excel.Application
        Get
            Return _HostApp
        End Get
        Set(ByVal vValue As Microsoft.Office.Interop.Excel.Application)
            _HostApp = vValue
        End Set
    End Property

#End Region

#Region " Load and Terminate "

    ''' <summary>
    ''' Loads the VB library and the Excel library (GaldaTro) for the host Excel, which becomes
    ''' DMUtilities' Office application (read by its logging and Excel checks), and registers the
    ''' products by code name; each is instantiated on its first dispatch (DemandLoadedProduct).
    ''' The new book and sheet templates are put in place and changed default settings notified.
    ''' </summary>
    Public Function Create(ByVal vHostApp As Microsoft.Office.Interop.Excel.Application) As Boolean
        ' Any exception is logged and returns False, leaving gLoaded unset and keeping whatever
        ' fields were assigned before the failure. gLoaded is set last, so True means every step
        ' ran; the template and notification steps swallow their own errors.
        Try
            HostApp = vHostApp
            DMUtilities.Globals.OfficeApplication = New BelreVo.Utilities.Office.Excel.ExcelApplication(vHostApp)
            FirstOperationInitTime.AppName = vHostApp.Name
            FirstOperationInitTime.AppVersion = vHostApp.Version
            FirstOperationInitTime.StartNew()
            oDMVBLib = New iVBLibPublic
            oDMXLLib = New GaldaTro.iXLLibPublic
            oDMXLLib.Init(vHostApp)
            AddProduct(New ProductInfo(dmProductCodeNamesFastTrack, dmProductNamesFastTrack, dmDLLNamesFastTrack, dmDLLDistFoldersFastTrack, dmClientProdIDsFastTrack, True) With {.FullName = dmProductFullNamesFastTrack})
            AddProduct(New ProductInfo(dmProductCodeNamesToolPack, dmProductNamesToolPack, dmDLLNamesToolPack, dmDLLDistFoldersToolPack, dmClientProdIDsToolPack, True) With {.FullName = dmProductFullNamesToolPack})
            AddProduct(New ProductInfo(dmProductCodeNamesXLink, dmProductCodeNamesXLink, dmDLLNamesXLink, dmDLLDistFoldersXLink, dmClientProdIDsXLink, True) With {.FullName = dmProductFullNamesXLink})
            AddProduct(New ProductInfo(dmProductCodeNamesPresLink, dmProductNamesPresLink, dmDLLNamesPresLink, dmDLLDistFoldersPresLink, dmClientProdIDsPresLink, True) With {.FullName = dmProductFullNamesPresLink})
            EnsureAppropriateTemplateFilesExistIfNeeded()
            RunNotificationSystem()
            mLib.gLoaded = True
            Return True
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError("RensaLor failed to load.", ex)
            Return False
        End Try
    End Function

    Private Sub AddProduct(vProductInfo As ProductInfo)
        ' Indexer assignment, so registering a code name twice replaces the earlier product
        ' instead of throwing, and clears its logged-error flag.
        Products(vProductInfo.CodeName) = New DemandLoadedProduct(vProductInfo, True)
        _haveLoggedErrorForProductDispatcher(vProductInfo.CodeName) = False
    End Sub

    ''' <summary>
    ''' Disposes every product (each removes itself from its libraries) and forgets them.
    ''' </summary>
    Public Sub Terminate()
        ' If a Dispose throws, the loop stops and Clear is not reached. After Clear, each
        ' dispatcher property hits KeyNotFoundException and returns Nothing, logging once per
        ' product.
        For Each product In Products.Values
            product.Dispose()
        Next
        Products.Clear()
    End Sub

#End Region

    ''' <summary>
    ''' Records, per code name, whether a dispatcher failure has been logged, which limits each
    ''' product to one logged failure until AddProduct registers it again.
    ''' </summary>
    Private _haveLoggedErrorForProductDispatcher As New Dictionary(Of String, Boolean)

    Private Function GetProductDispatcher(Of T)(vProductCodeName As String) As T
        Try
            EvtaTra.Utilities.MainThreadExecutor.WarnIfMtaThread(2)
            ' Reading iGlobal is where a demand-loaded product is first instantiated. An unknown
            ' code name, or an iGlobal that isn't T, throws and ends in the catch.
            Dim dispatcher = CType(Products(vProductCodeName).iGlobal, T)
            FirstOperationInitTime.LogInitTime(vProductCodeName, Nothing)
            Return dispatcher
        Catch ex As Exception
            ' ContainsKey covers code names never passed to AddProduct. Example: the first failure
            ' for PresLink logs and sets the flag True, and later failures return Nothing
            ' silently.
            If Not (_haveLoggedErrorForProductDispatcher.ContainsKey(vProductCodeName) AndAlso _haveLoggedErrorForProductDispatcher(vProductCodeName)) Then
                EvtaTra.Utilities.Logger.LogError(
                    $"Failed to obtain dispatcher for product {vProductCodeName}",
                    ex)
                _haveLoggedErrorForProductDispatcher(vProductCodeName) = True
            End If
        End Try
        Return Nothing
    End Function

    Public ReadOnly Property FastTrackDispatcher As TalviDex.iGlobal
        Get
            Return GetProductDispatcher(Of TalviDex.iGlobal)("FastTrack")
        End Get
    End Property

    Public ReadOnly Property PresLinkDispatcher As TalnoNia.iGlobal
        Get
            Return GetProductDispatcher(Of TalnoNia.iGlobal)("PresLink")
        End Get
    End Property

    Public ReadOnly Property XLinkDispatcher As BelroRen.iGlobal
        Get
            Return GetProductDispatcher(Of BelroRen.iGlobal)("SourceDocumentManager")
        End Get
    End Property

    Public ReadOnly Property ModelingDispatcher As DMModelingToolPack.iGlobal
        Get
            Return GetProductDispatcher(Of DMModelingToolPack.iGlobal)("ModelingToolPack")
        End Get
    End Property

End Module
