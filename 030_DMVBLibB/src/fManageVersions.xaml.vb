Imports EvtaTra.UIControls.VBCompatibleControls
Imports EvtaTra.Configuration

Partial Public Class fManageVersions
    Inherits CompatibleWindow

    Private gFullName As String

    ''' <summary>
    ''' Visibility is only ever switched on here. When the flag is False, the checkbox keeps its
    ''' XAML default, which is unchecked.
    ''' </summary>
    Private Sub InitializeVersionAndVisibilityCheckBox(vVersionText As String, vIsVisibilityChecked As Boolean)
        QAtxtVersion.Text = vVersionText
        If vIsVisibilityChecked Then QAchkboxVisible.IsChecked = True
    End Sub

    Public Sub New(vVersionText As String, vIsVisibilityChecked As Boolean)
        InitializeComponent()
        InitializeVersionAndVisibilityCheckBox(vVersionText, vIsVisibilityChecked)
    End Sub

    Public Sub New(ByVal vHasVersion As Boolean, Optional ByVal vFullName As String = "", Optional ByRef vAllPages As Boolean = False, Optional ByVal vVersionText As String = "", Optional ByVal vIsVisibilityChecked As Boolean = False)
        InitializeComponent()
        ' Text and visibility are applied before Init runs, so anything Init sets on these
        ' controls takes precedence.
        InitializeVersionAndVisibilityCheckBox(vVersionText, vIsVisibilityChecked)
        Init(vHasVersion, vFullName, vAllPages)
    End Sub


    ''' <summary>
    ''' The version's file (gFullName) and whether the version shows on all pages; the Path button
    ''' is offered only when the document has a version and a file.
    ''' </summary>
    Private Sub Init(ByVal vHasVersion As Boolean, ByVal vFullName As String, ByVal vAllPages As Boolean)
        gFullName = vFullName
        QAchkboxShowOnAllPages.IsChecked = vAllPages
        QAbtnPath.IsEnabled = vHasVersion AndAlso Not String.IsNullOrEmpty(vFullName)
    End Sub

    Public ReadOnly Property VersionText As String
        Get
            Return QAtxtVersion.Text
        End Get
    End Property

    Public ReadOnly Property IsVisibilityChecked As Boolean
        Get
            Return QAchkboxVisible.IsChecked.GetValueOrDefault()
        End Get
    End Property

    Public ReadOnly Property AllPages As Boolean
        Get
            Return QAchkboxShowOnAllPages.IsChecked.GetValueOrDefault()
        End Get
    End Property

    ''' <summary>
    ''' Each time the window comes to the front, the version text is ready to be typed over.
    ''' </summary>
    Private Sub fManageVersions_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        QAtxtVersion.Focus()
        QAtxtVersion.SelectAll()
    End Sub

    ''' <summary>
    ''' Puts the version's file name in the version text.
    ''' </summary>
    Private Sub QAbtnPath_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        QAtxtVersion.Text = gFullName
    End Sub

    Private Sub QAbtnOK_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Cancelled = False
        Close()
    End Sub

    Private Sub QAbtnCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Cancelled = True
        Close()
    End Sub
End Class
