' Dialog window that offers the user a newer version of a linked source file. The constructor
' rejects missing arguments, builds the view model with the window's Close method so the view
' model can dismiss the dialog, and binds it as the DataContext.
Imports System.Windows
Imports BelreVo.Office.Productivity.Core

Namespace LinkHealing
    Public Class PromptLatestVersionView
        Inherits EvtaTra.UIControls.VBCompatibleControls.CompatibleWindow

        Public ReadOnly Property ViewModel As PromptLatestVersionViewModel

        Public Sub New(ByVal sourceDirectory As String,
                       ByVal originalFileName As String,
                       ByVal latestVersionFile As Clients.SharePointOnline.Models.LatestVersionFile,
                       ByVal isForUpdate As Boolean)
            ' In Visual Basic, a string compared with = Nothing also matches an empty string, so
            ' empty values throw here too.
            If sourceDirectory = Nothing Then
                Throw New ArgumentNullException(NameOf(sourceDirectory))
            End If
            If originalFileName = Nothing Then
                Throw New ArgumentNullException(NameOf(originalFileName))
            End If
            If latestVersionFile Is Nothing Then
                Throw New ArgumentNullException(NameOf(latestVersionFile))
            End If

            InitializeComponent()
            _ViewModel = New PromptLatestVersionViewModel(
                sourceDirectory,
                originalFileName,
                latestVersionFile,
                isForUpdate,
                AddressOf Me.Close)
            Me.DataContext = ViewModel

        End Sub

        Private Sub fPromptLatestVersion_OnLoaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
            ' Deferred to Background priority so layout has run and ActualHeight holds the
            ' measured height; setting equal minimum and maximum then locks the height.
            Me.Dispatcher.InvokeAsync(
                Sub()
                    Me.MinHeight = Me.ActualHeight
                    Me.MaxHeight = Me.ActualHeight
                End Sub, Windows.Threading.DispatcherPriority.Background)
        End Sub
    End Class
End Namespace
