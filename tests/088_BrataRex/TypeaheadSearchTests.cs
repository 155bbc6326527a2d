/*
 * Drives TypeaheadSearchViewModel through its QueryText setter against two recording
 * ISearchResultsProvider classes, then checks the results, status, popup and progress-bar state
 * the model exposes. Provider answers at once: either two results built from the query, or it
 * throws its Failure. SlowProvider returns one pending task per search, so the test decides when
 * and how each search ends. The tests expect setting QueryText to start a search by itself.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Threading.Tasks;
using BelreVo.Office.Productivity.Core.DataService.Exceptions;
using BrataRex.TypeaheadSearch;
using Xunit;
using Status = BrataRex.TypeaheadSearch.TypeaheadSearchViewModel.SearchStatus;

namespace BrataRex.Tests
{
    public class TypeaheadSearchTests
    {
        private class Provider : ISearchResultsProvider
        {
            /// <summary>
            /// Every query passed to SearchAsync, in call order. The tests count it to prove which
            /// QueryText changes reached the provider.
            /// </summary>
            public readonly List<string> Queries = new List<string>();
            public int Cancels;
            /// <summary>
            /// When set, SearchAsync throws this exception synchronously and returns no task, so
            /// the view model meets the failure at the call itself.
            /// </summary>
            public Exception Failure;

            public ObservableCollection<object> SearchResults { get; private set; } = new ObservableCollection<object>();

            public void CancelActiveSearch() => Cancels++;

            public Task SearchAsync(string query)
            {
                Queries.Add(query);
                if (Failure != null)
                {
                    throw Failure;
                }
                // The collection is replaced rather than filled, so the expected items can only
                // come from a read of SearchResults made after this call. For example, 'Acme'
                // gives 'Acme Inc' and 'Acme Ltd'.
                SearchResults = new ObservableCollection<object> { query + " Inc", query + " Ltd" };
                return Task.CompletedTask;
            }
        }

        [Fact]
        public void TypingSearchesAndShowsTheProvidersResults_PickingOneClearsTheQuery()
        {
            var provider = new Provider();
            var model = new TypeaheadSearchViewModel { SearchProvider = provider };
            object picked = null;
            model.SelectedResultChanged += (s, result) => picked = result;

            model.QueryText = "Acme";

            Assert.Equal(new[] { "Acme" }, provider.Queries);
            Assert.Equal(new object[] { "Acme Inc", "Acme Ltd" }, model.SearchResults);
            Assert.Equal(Status.Success, model.ActiveSearchStatus);
            Assert.True(model.IsPopupVisible);
            Assert.False(model.IsProgressBarVisible);

            // Picking a result must raise SelectedResultChanged, clear QueryText and hide the
            // popup. The single recorded query shows that clearing the text started no new search.
            model.SelectResultCommand.Execute("Acme Ltd");

            Assert.Equal("Acme Ltd", picked);
            Assert.Equal(string.Empty, model.QueryText);
            Assert.False(model.IsPopupVisible);
            Assert.Single(provider.Queries);
        }

        [Theory]
        [InlineData("auth", Status.AuthenticationError)]
        [InlineData("timeout", Status.UnknownError)]
        [InlineData("other", Status.UnknownError)]
        [InlineData("cancelled", Status.InProgress)]
        public void AFailedSearchSetsItsStatusAndHidesTheProgressBar(string failure, Status expected)
        {
            // Each case name picks the exception thrown. A cancellation expects the status to stay
            // InProgress, while the other exceptions end in an error status. Every case still
            // expects empty results and a hidden progress bar.
            var provider = new Provider
            {
                Failure = failure == "auth" ? new LimaAuthenticationException()
                    : failure == "timeout" ? new RequestTimeoutException()
                    : failure == "cancelled" ? new OperationCanceledException()
                    : (Exception)new InvalidOperationException()
            };
            var model = new TypeaheadSearchViewModel { SearchProvider = provider };

            model.QueryText = "Acme";

            Assert.Equal(expected, model.ActiveSearchStatus);
            Assert.Empty(model.SearchResults);
            Assert.False(model.IsProgressBarVisible);
        }

        [Fact]
        public void ABlankQueryCancelsAndGoesBackToIdleWithoutSearching()
        {
            var provider = new Provider();
            var model = new TypeaheadSearchViewModel { SearchProvider = provider };
            model.QueryText = "Acme";
            // Taken after the first search, so only cancels caused by the blank query are counted.
            int cancels = provider.Cancels;

            model.QueryText = "  ";
            model.SearchCommand.ExecuteAsync("").Wait();

            Assert.Single(provider.Queries);
            Assert.True(provider.Cancels > cancels);
            Assert.False(model.IsPopupVisible);
            Assert.Empty(model.SearchResults);
            Assert.Equal(Status.Idle, model.ActiveSearchStatus);
        }

        private class SlowProvider : ISearchResultsProvider
        {
            public readonly List<TaskCompletionSource<bool>> Searches = new List<TaskCompletionSource<bool>>();

            public ObservableCollection<object> SearchResults { get; } = new ObservableCollection<object>();

            public void CancelActiveSearch() { }

            public Task SearchAsync(string query)
            {
                Searches.Add(new TaskCompletionSource<bool>());
                return Searches[Searches.Count - 1].Task;
            }
        }

        [Fact]
        public void ACancelledSearchThatEndsLateLeavesTheNewerSearchsProgressBarShown()
        {
            var provider = new SlowProvider();
            var model = new TypeaheadSearchViewModel { SearchProvider = provider };

            model.QueryText = "A";
            model.QueryText = "Ac";
            // The older search ends cancelled while the newer one is still pending. The bar must
            // stay on, and only completing the newer search may hide it.
            provider.Searches[0].SetCanceled();

            Assert.True(model.IsProgressBarVisible);

            provider.Searches[1].SetResult(true);

            Assert.False(model.IsProgressBarVisible);
        }
    }
}
