' Lets the user attach PowerPoint files to a folder in a tree of virtual folders, picking them
' from the local drive or from SharePoint Online. Init must run before the form loads: it builds
' the view model, whose two relay commands call the two add paths, and the Load handler binds the
' split button to that view model. Each add path resolves the selected tree node to its folder,
' gathers file names and hands them to the view model. It then refreshes the tree and updates the
' split button.
Imports BrataRex.SplitButton
Imports DMLinkLib
Imports DMLinkLib.BrowseFiles
Imports DMPPTLib_NET
Imports EvtaTra.Utilities
Imports DMVBLibB
Imports System.Runtime.InteropServices
Imports System.Web
Imports System.Windows.Forms.Integration
Imports Point = System.Drawing.Point

#Disable Warning BC42105, BC42106, BC42353, BC42504, BC42505

Namespace DMPresLinkPPT
Partial Friend Class fInsertSlideSetup
	Inherits EvtaTra.UIControls.VBCompatibleControls.CompatibleForm
	Implements BrataRex.IInitializable

	Private _viewModel As fInsertSlideSetupViewModel

	''' <summary>
	''' parameters(0), when given, is the list of virtual folders the tree shows.
	''' </summary>
	Public Function Init(parameters As Object()) As Boolean Implements BrataRex.IInitializable.Init
		' TryCast yields Nothing when parameters(0) is not a List(Of cVirtualFolder), so a wrong
		' type is handled like a missing one.
		Dim folders As List(Of cVirtualFolder) = If(parameters IsNot Nothing AndAlso parameters.Length > 0, TryCast(parameters(0), List(Of cVirtualFolder)), Nothing)
		_viewModel = New fInsertSlideSetupViewModel(New DMUtilities.RelayCommand(Sub() AddSharePointOnlineFile()), New DMUtilities.RelayCommand(Sub() AddLocalFiles()), folders)
		Return True
	End Function

	Private Sub AddSharePointOnlineFile()
		Try
			AddFiles(BrowseOption.SharePointOnline)
		Catch ex As Exception
			Logger.LogError(Err.Description, ex)
		End Try
	End Sub

	Private Sub AddLocalFiles()
		Try
			AddFiles(BrowseOption.LocalDrive)
		Catch ex As Exception
			Logger.LogError(Err.Description, ex)
		End Try
	End Sub

	''' <summary>
	''' The browse source decides both the file picker and whether the category check runs.
	''' </summary>
	Private Sub AddFiles(ByVal browseOption As BrowseOption)
		Dim folder As cVirtualFolder
		Try
			Dim selectedFilesList As New List(Of String)
			Dim selectedNode As TreeNode = QAtreeControl.SelectedNode

			If selectedNode Is Nothing Then Exit Sub
			' A selected file node is replaced by its parent folder node; this goes up only one
			' level.
			If selectedNode.Parent IsNot Nothing Then selectedNode = selectedNode.Parent

			Select Case browseOption
				Case BrowseOption.SharePointOnline
					selectedFilesList.AddRange(DMVBLibB.iFile.GetOpenFilesFullNameForCloud(Handle, "", ".ppt,.pot,.pptx,.pptm,.potx,.potm", True))
				Case BrowseOption.LocalDrive
					' Only the local-drive path checks for a special category, and it stops before
					' any picker opens.
					If IsSpecialCategory(UnfriendlyFolderName(selectedNode.Text)) Then
						DMVBLibB.iScreen.DMMsgBox("", "Cannot add files to the selected category. Please try creating another and adding files to it.", MsgBoxStyle.OkOnly, mConst.dmPlainCaption(), Nothing, 0UI)
						Return
					End If
					selectedFilesList.AddRange(GetSelectedFilesFullNamesList())
			End Select

			'Find the parent folder for the file to open to put in file correctly in the treenode structure.
			If Not _viewModel.FindFolder(selectedNode.Text, folder) Then Exit Sub

			'Add files to folder in vendor pane and in the Windows registry
			_viewModel.AddFilesToFolder(folder, selectedFilesList, selectedNode)

			'Update the Treeview for the user
			RefreshForm()

			' Runs only after the add completes; the early exits above skip it.
			_viewModel.SplitButtonViewModel.UpdateMainSplitButton(browseOption)

		Catch ex As Exception
			Logger.LogError(Err.Description, ex)
		End Try
	End Sub

	''' <summary>
	''' Adds a top-level node whose key and text are both the folder name, using image 0 normally
	''' and image 1 when selected. The new node is then selected. Returns False only when an
	''' exception is logged.
	''' </summary>
	Private Function AddFolder(ByVal vFolderName As String) As Boolean
		Dim newNode As TreeNode

		Try
			newNode = QAtreeControl.Nodes.Add(vFolderName, vFolderName, 0, 1)
			newNode.Expand()
			QAtreeControl.SelectedNode = newNode
			AddFolder = True
		Catch ex As Exception
			Logger.LogError(Err.Description, ex)
			AddFolder = False
		End Try

	End Function

	Private Shared Function GetSelectedFilesFullNamesList() As List(Of String)
		Try
			Dim selectedFilesFullNamesList As New List(Of String)

			Dim selectedFilesFullNames = oDMVBLib.iFile.GetOpenFilesFullName("", oDMVBLib.iFile.MyDocumentsFolderPath, oDMVBLib.iConst.dmFilterPPT)

			' A Nothing result from the picker gives an empty list, so callers can always AddRange
			' the result.
			If selectedFilesFullNames Is Nothing Then
				Return selectedFilesFullNamesList
			End If

			For Each selectedFileFullName As Object In selectedFilesFullNames
				selectedFilesFullNamesList.Add(selectedFileFullName)
			Next

			Return selectedFilesFullNamesList
		Catch ex As Exception
			Logger.LogError(Err.Description, ex)
			Return New List(Of String)
		End Try
	End Function

	''' <summary>
	''' The WPF split button is built here from the view model that Init created, then hosted
	''' through an ElementHost in cell (0, 0) of the table layout panel.
	''' </summary>
	Private Sub fInsertSlideSetup_Load(sender As Object, e As EventArgs) Handles MyBase.Load
		QAsplitButton = New SplitButtonControl() With {
			.Width = 80,
			.Height = 26,
			.Margin = New Windows.Thickness(0, 0, 0, 0),
			.Name = "QAsplitButton",
			.TabIndex = 5,
			.DataContext = _viewModel.SplitButtonViewModel
		}
		QAsplitButton.InitializeComponent()
		QAelementHostSplitButtonWrapper = New ElementHost() With {
			.AutoSize = True,
			.Dock = DockStyle.Fill,
			.Location = New Point(0, 0),
			.Name = "QAelementHostSplitButtonWrapper",
			.TabIndex = 8,
			.Text = "QAelementHostSplitButtonWrapper",
			.Child = QAsplitButton
		}
		QAtableLayoutPanelSplitButton.Controls.Add(QAelementHostSplitButtonWrapper, 0, 0)
	End Sub
End Class

End Namespace
