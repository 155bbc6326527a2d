' Runs logo searches for a typeahead control through an ILogoServiceConnector and exposes the
' latest results as an untyped observable collection. Each SearchAsync call cancels the previous
' one through the shared ActiveSearchTokenSource, so only the newest search can publish results.
Imports System.Collections.ObjectModel
Imports System.Threading
Imports BelreVo.Office.Productivity.Core.Clients.Logos
Imports BrataRex.TypeaheadSearch
Imports EvtaTra.Utilities

Namespace DMPresLinkPPT.Logos
    Public Class LogoSearchProvider
        Implements ISearchResultsProvider
        ''' This is the max image size that Typeahead allows for
        Private Const TypeaheadLogoImageSize As Integer = 60
        Private Const TypeaheadTimeoutAfterMS As Integer = 10000
        Private _logoServiceConnector As ILogoServiceConnector
        Private _searchResults As ObservableCollection(Of Object)

        Public Sub New()
            Me.New(New LogoServiceConnector())
        End Sub

        ''' <summary>
        ''' Lets a different connector be supplied; the public constructor passes a new
        ''' LogoServiceConnector here.
        ''' </summary>
        Friend Sub New(logoServiceConnector As ILogoServiceConnector)
            _logoServiceConnector = logoServiceConnector
        End Sub

        Public ReadOnly Property SearchResults As ObservableCollection(Of Object) Implements ISearchResultsProvider.SearchResults
            Get
                Return _searchResults
            End Get
        End Property

        Friend Property ActiveSearchTokenSource As CancellationTokenSource

        Public Async Function SearchAsync(query As String) As Task Implements ISearchResultsProvider.SearchAsync
            CancelActiveSearch()
            Using tokenSourceForThisSearch As New CancellationTokenSource()
                ActiveSearchTokenSource = tokenSourceForThisSearch
                Try
                    Dim searchResults = Await _logoServiceConnector.SearchForLogos(query, TypeaheadLogoImageSize, tokenSourceForThisSearch.Token)
                    ' Throws if a newer search cancelled this one while the service call was
                    ' pending, so a stale response never replaces the results.
                    tokenSourceForThisSearch.Token.ThrowIfCancellationRequested()

                    ' A Nothing result from the service becomes an empty collection, so
                    ' SearchResults is empty rather than Nothing.
                    Me._searchResults = New ObservableCollection(Of Object)(If(searchResults, New ObservableCollection(Of ILogoResult)))
                Finally
                    ' A newer search may already have stored its own source here, so the property
                    ' is cleared only while it still points at this search's source.
                    If ActiveSearchTokenSource Is tokenSourceForThisSearch Then
                        ActiveSearchTokenSource = Nothing
                    End If
                End Try
            End Using
        End Function

        Public Sub CancelActiveSearch() Implements ISearchResultsProvider.CancelActiveSearch
            Try
                ' Errors raised while cancelling are swallowed, so starting a new search never
                ' fails because of the old one.
                ActiveSearchTokenSource?.Cancel()
            Catch ex As Exception
                ' Ignore task canceled exceptions
            End Try
        End Sub
    End Class
End Namespace
