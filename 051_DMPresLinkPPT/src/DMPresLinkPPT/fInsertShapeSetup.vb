' Sets up the Windows Forms dialog for configuring insert-shape sources by pairing the form with a
' view model that does the actual file and folder adding. Init must run before the form loads,
' because the Load handler reads split-button view models from _viewModel and would throw on
' Nothing otherwise. On load, two WPF split buttons are bound to those view models and placed in
' the form's layout through ElementHost wrappers. Their commands call back into the form's Add
' methods, which pass the chosen browse source, the selected tree node and the window handle to
' the view model.
Imports System.Windows
Imports BrataRex
Imports BrataRex.ExtendedTreeView
Imports BrataRex.TreeViewEx
Imports DMInterfaces
Imports DMLinkLib
Imports DMLinkLib.BrowseFiles
Imports EvtaTra
Imports EvtaTra.ExtensionMethods
Imports EvtaTra.Utilities
Imports Microsoft.Office.Interop
Imports BelreVo.Office.Productivity
Imports Newtonsoft.Json

Namespace DMPresLinkPPT
Partial Friend Class fInsertShapeSetup
    Inherits EvtaTra.UIControls.VBCompatibleControls.CompatibleForm
    Implements IInitializable

    ''' <summary>
    ''' Set only by Init; every Add method and the Load handler read it.
    ''' </summary>
    Private _viewModel As fInsertShapeSetupViewModel

    Public Function Init(parameters As Object()) As Boolean Implements IInitializable.Init
        ' The four commands map, in order, to adding an online folder, a local folder, online
        ' files and local files. The shared download manager instance is the last argument. The
        ' function returns True in every case once the view model exists.
        _viewModel = New fInsertShapeSetupViewModel(New DMUtilities.RelayCommand(Sub() AddSharePointOnlineFolder()), New DMUtilities.RelayCommand(Sub() AddLocalFolder()),
                                                    New DMUtilities.RelayCommand(Sub() AddSharePointOnlineFiles()), New DMUtilities.RelayCommand(Sub() AddLocalFiles()),
                                                    Nothing, VBAForms.InsertShapes.InsertShapesDownloadManager.Instance)
        Return True
    End Function

    ''' <summary>
    ''' Invalid comes first, so it is the value 0 that an unassigned FolderType holds.
    ''' </summary>
    Private Enum FolderType
        Invalid
        PowerpointShapes
        ImageFolder
    End Enum

    Public Sub New()
        InitializeComponent()
        ' The handlers are attached after InitializeComponent because the controls they refer to
        ' exist only once it has run.
        AddHandler QAbtnOpenFile.Click, AddressOf btnOpenFile_Click
        AddHandler QAbtnDeleteFile.Click, AddressOf btnDeleteFile_Click
        AddHandler QAbtnClose.Click, AddressOf btnClose_Click
        AddHandler QAbtnAdd.Click, AddressOf btnAdd_Click
        AddHandler QAbtnDelete.Click, AddressOf btnDelete_Click
        AddHandler QAbtnEdit.Click, AddressOf btnEdit_Click
        AddHandler QAtreeControl.AfterSelect, AddressOf TreeControl_Click
        AddHandler QAtreeControl.KeyUp, AddressOf TreeControl_KeyUp
        AddHandler QAcheckBoxImageFolder.CheckedChanged, AddressOf ChkBxImgPath_CheckedChanged
    End Sub

    Private Sub fInsertSlideSetup_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The DataContext links this button to the view model's location options, so its menu
        ' choices run the folder commands built in Init.
        QAsplitButtonSelectLocation = New SplitButton.SplitButtonControl() With {
            .Width = 109,
            .Height = 26,
            .Margin = New System.Windows.Thickness(0, 0, 0, 0),
            .Name = "QAsplitButtonSelectLocation",
            .TabIndex = 5,
            .DataContext = _viewModel.SplitButtonViewModelSelectLocation
        }
        QAsplitButtonSelectLocation.InitializeComponent()

        ' ElementHost is what lets the WPF split button sit inside the Windows Forms table layout.
        ' Dock Fill makes it take up the whole cell.
        QAelementHostSplitButtonSelectLocationWrapper = New Windows.Forms.Integration.ElementHost() With {
            .AutoSize = True,
            .Dock = System.Windows.Forms.DockStyle.Fill,
            .Location = New System.Drawing.Point(0, 0),
            .Margin = New System.Windows.Forms.Padding(0),
            .Name = "QAelementHostSplitButtonSelectLocationWrapper",
            .TabIndex = 8,
            .Text = "QAelementHostSplitButtonSelectLocationWrapper",
            .Child = QAsplitButtonSelectLocation
        }

        ' This button uses a 3-unit top and bottom margin, which its host mirrors, while the
        ' location button has none.
        QAsplitButtonAddFiles = New SplitButton.SplitButtonControl() With {
            .Width = 109,
            .Height = 26,
            .Margin = New System.Windows.Thickness(0, 3, 0, 3),
            .Name = "QAsplitButtonAddFiles",
            .TabIndex = 5,
            .DataContext = _viewModel.SplitButtonViewModelAddFiles
        }
        QAsplitButtonAddFiles.InitializeComponent()

        QAelementHostSplitButtonAddFilesWrapper = New Windows.Forms.Integration.ElementHost() With {
            .AutoSize = True,
            .BackColor = System.Drawing.SystemColors.Control,
            .Cursor = System.Windows.Forms.Cursors.Default,
            .Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte)),
            .ForeColor = System.Drawing.SystemColors.ControlText,
            .Dock = System.Windows.Forms.DockStyle.Fill,
            .Location = New System.Drawing.Point(0, 3),
            .Margin = New System.Windows.Forms.Padding(0, 3, 0, 3),
            .Name = "QAelementHostSplitButtonAddFilesWrapper",
            .RightToLeft = System.Windows.Forms.RightToLeft.No,
            .Size = New System.Drawing.Size(200, 30),
            .TabIndex = 8,
            .Text = "QAelementHostSplitButtonAddFilesWrapper",
            .Child = QAsplitButtonAddFiles
        }

        ' Add WPF Element host to Win Forms DCC
        QAtableLayoutPanelSplitButton.Controls.Add(QAelementHostSplitButtonSelectLocationWrapper, 0, 0)
        ' Each host goes into column 0, row 0 of its own table layout panel.
        QATableLayoutPanel2.Controls.Add(QAelementHostSplitButtonAddFilesWrapper, 0, 0)
    End Sub

    Private Sub AddSharePointOnlineFiles()
        Try
            ' The selected node tells the view model where in the tree to add. The form's handle
            ' is passed so any browse dialog can be owned by this window.
            _viewModel.AddFiles(BrowseOption.SharePointOnline, QAtreeControl.SelectedNode, Me.Handle)
        Catch e As Exception
            ' The error is logged and then swallowed, so a failed add leaves the dialog open and
            ' does not raise out of the command.
            Logger.LogError(Err.Description, e)
        End Try
    End Sub

    Private Sub AddLocalFiles()
        Try
            _viewModel.AddFiles(BrowseOption.LocalDrive, QAtreeControl.SelectedNode, Me.Handle)
        Catch e As Exception
            Logger.LogError(Err.Description, e)
        End Try
    End Sub

    Private Sub AddSharePointOnlineFolder()
        Try
            _viewModel.AddFolder(BrowseOption.SharePointOnline, QAtreeControl.SelectedNode, Me.Handle)
        Catch e As Exception
            Logger.LogError(Err.Description, e)
        End Try
    End Sub

    Private Sub AddLocalFolder()
        Try
            _viewModel.AddFolder(BrowseOption.LocalDrive, QAtreeControl.SelectedNode, Me.Handle)
        Catch e As Exception
            Logger.LogError(Err.Description, e)
        End Try
    End Sub

    ''' <summary>
    ''' When vNode is Nothing, the return value is never assigned, so the function returns False.
    ''' For example, a root node (Level 0) gives True and its child (Level 1) gives False.
    ''' </summary>
    Private Function IsTopLevelNode(vNode As System.Windows.Forms.TreeNode) As Boolean
        If Not vNode Is Nothing Then
            IsTopLevelNode = (vNode.Level = 0)
        End If
    End Function

End Class
End Namespace
