' Hosts the logo-insertion dialog as a chrome window owned by the host application's window, with
' an InsertLogosViewModel as its data context. The constructor adds the footer Insert and Cancel
' buttons and hands the typeahead search control's model to the view model. It also subscribes to
' the view model's SetFocusTo event so the model can move keyboard focus, and OnClosed removes
' that subscription. Every event handler logs exceptions instead of letting them reach WPF.
Imports BrataRex
Imports BrataRex.DynamicControlBar
Imports EvtaTra.Utilities
Imports EvtaTra.Utilities.ExtensionMethods
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Navigation

Namespace DMPresLinkPPT.Logos
    Partial Public Class InsertLogos
        Inherits CustomChromeWindow

        Public Sub New(viewModel As InsertLogosViewModel)
            ' The host application's window handle becomes the owner of this dialog.
            MyBase.New(mDOM.HostApp.HWND)
            ' The data context is set before InitializeComponent so the XAML bindings, and the
            ' ViewModel property used just below, already see the model.
            DataContext = viewModel
            ' This call is required by the designer.
            InitializeComponent()
            Name = "QAwndInsertLogos"
            ' Add any initialization after the InitializeComponent() call.   

            AddButtonModels()
            Me.Name = "QAwndInsertLogos"
            ' This must run after InitializeComponent, because that call creates the search
            ' control whose model is handed over here.
            ViewModel.SearchViewModel = QAtypeaheadsearchLogos.ViewModel
            AddHandler ViewModel.SetFocusTo, AddressOf SetFocusToEventHandler
        End Sub
        Protected Overrides ReadOnly Property ShowMinimizeMaximize As Boolean = False

        Public ReadOnly Property ViewModel As InsertLogosViewModel
            Get
                Return DataContext
            End Get
        End Property

        Private Sub AddButtonModels()
            ' The name "QAbtnInsert" is what SetFocusToEventHandler searches for, so both places
            ' must use the same name.
            Dim insertButtonModel As New ButtonDataModel("QAbtnInsert", "Insert", ViewModel.InsertCommand(), "", True, False)
            RightControlModelsSource.Add(insertButtonModel)
            Dim cancelButtonModel As New ButtonDataModel("QAbtnCancel", "Cancel", Nothing, "", False, True)
            RightControlModelsSource.Add(cancelButtonModel)
        End Sub

        Private Sub Hyperlink_RequestNavigate(sender As Object, e As RequestNavigateEventArgs)
            Try
                ' The link's address is passed to the view model as a string. A failure to open it
                ' is only logged.
                ViewModel.OpenUrl(e.Uri.ToString())
            Catch ex As Exception
                Logger.LogError(ex)
            End Try
        End Sub
        Private Sub InsertLogos_Loaded() Handles Me.Loaded
            Try
                QAtypeaheadsearchLogos.Focus()
            Catch ex As Exception
                Logger.LogError(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Enum values other than the two handled leave the focus where it is.
        ''' </summary>
        Private Sub SetFocusToEventHandler(control As InsertLogosViewModel.FocusableDialogControl)
            Try
                Select Case control
                    Case InsertLogosViewModel.FocusableDialogControl.TypeaheadSearchBar
                        QAtypeaheadsearchLogos.Focus()
                    Case InsertLogosViewModel.FocusableDialogControl.InsertButton
                        Me.TryFindVisualChildByName(Of System.Windows.Controls.Button)("QAbtnInsert").Focus()
                End Select
            Catch ex As Exception
                Logger.LogError(ex)
            End Try
        End Sub


        Protected Overrides Sub OnClosed(e As EventArgs)
            Try
                ' Removing the handler stops the view model's event from keeping a reference to
                ' this closed window. The Finally block still runs the base close logic if the
                ' removal throws.
                RemoveHandler ViewModel.SetFocusTo, AddressOf SetFocusToEventHandler
            Catch ex As Exception
                Logger.LogError(ex)
            Finally
                MyBase.OnClosed(e)
            End Try
        End Sub
    End Class
End Namespace
