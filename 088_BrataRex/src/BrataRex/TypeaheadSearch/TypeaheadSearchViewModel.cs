/*
 * Drives a typeahead search box: setting QueryText shows a popup and starts an asynchronous search
 * through the assigned SearchProvider, while clearing it cancels the search and hides the popup.
 * Each search first cancels the previous one and clears the results; on success SearchResults
 * becomes the provider's collection, and failures are turned into a SearchStatus value and logged.
 * A version counter lets only the latest search turn the progress bar off. Picking a result stores
 * it, raises SelectedResultChanged, clears the query and hides the popup. SearchProvider must be
 * assigned before any search or cancel runs.
 */
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows.Input;
using EvtaTra.Utilities;
using BelreVo.Office.Productivity.Core.DataService.Exceptions;
using DMUtilities;
using QuavoTec;

namespace BrataRex.TypeaheadSearch
{
    public class TypeaheadSearchViewModel : INotifyPropertyChanged, IDisposable
    {
        private bool _isProgressBarVisible;
        private bool _isPopupVisible;
        private ObservableCollection<object> _searchResults = new ObservableCollection<object>();
        private SearchStatus _searchStatus;
        private object _selectedResult;
        private string _queryText;
        private bool _isDisposed;
        /// <summary>
        /// Incremented for each non-blank search and checked after the await to tell whether a
        /// newer search has started in the meantime.
        /// </summary>
        private int _searchVersion;

        public enum SearchStatus
        {
            Idle,
            InProgress,
            Success,
            AuthenticationError,
            TimeoutError,
            UnknownError,
        }

        public TypeaheadSearchViewModel()
        {
            this.HidePopupCommand = new RelayCommand(_ => this.IsPopupVisible = false);
            this.ShowPopupCommand = new RelayCommand(_ => this.IsPopupVisible = true);
            this.SearchCommand = new AsyncRelayCommand<string>(this.Search);
            // Calls straight into SearchProvider, so it requires SearchProvider to be set before
            // it runs.
            this.CancelPendingSearchCommand = new RelayCommand(_ => this.SearchProvider.CancelActiveSearch());
            this.SelectResultCommand = new RelayCommand(this.SelectResult);
            this.CancelCommand = new RelayCommand(_ =>
            {
                this.CancelPendingSearchCommand.Execute(null);
                this.HidePopupCommand.Execute(null);
            });
        }

        public ISearchResultsProvider SearchProvider { get; set; }

        public ICommand HidePopupCommand { get; }
        public ICommand ShowPopupCommand { get; }
        public IAsyncCommand<string> SearchCommand { get; }
        public ICommand CancelPendingSearchCommand { get; }
        public ICommand SelectResultCommand { get; }
        public ICommand CancelCommand { get; }

        public bool IsProgressBarVisible { get => this._isProgressBarVisible; set { this._isProgressBarVisible = value; OnPropertyChanged(); } }

        public bool IsPopupVisible { get => this._isPopupVisible; set { this._isPopupVisible = value; OnPropertyChanged(); } }

        private async Task Search(string query)
        {
            this.CancelPendingSearchCommand.Execute(null);
            // Clears the current collection in place; after an earlier success that collection is
            // the provider's own, so the provider's results are emptied as well.
            this.SearchResults.Clear();

            if (string.IsNullOrWhiteSpace(query))
            {
                this.ActiveSearchStatus = SearchStatus.Idle;
                return;
            }

            // For example, if query "ab" takes version 3 and "abc" starts before it finishes, the
            // counter reaches 4, so only the "abc" search hides the progress bar.
            var version = ++this._searchVersion;
            this.IsProgressBarVisible = true;
            // A search that ends in cancellation or disposal leaves ActiveSearchStatus at
            // InProgress unless a newer search changes it.
            this.ActiveSearchStatus = SearchStatus.InProgress;
            try
            {
                await this.SearchProvider.SearchAsync(query);
                // Takes the provider's collection object itself, not a copy, so later changes the
                // provider makes to it show up here.
                this.SearchResults = this.SearchProvider.SearchResults;
                this.ActiveSearchStatus = SearchStatus.Success;
            }
            catch (OperationCanceledException)
            {
                // Do nothing. Don't want to spit out logs with exception.
            }
            catch (ObjectDisposedException)
            {
                // Do nothing. Console is just closing.
            }
            catch (RequestTimeoutException e)
            {
                // A timeout is reported as UnknownError.
                this.ActiveSearchStatus = SearchStatus.UnknownError;
                Logger.LogError("Search submission timeout", e);
            }
            catch (LimaAuthenticationException e)
            {
                this.ActiveSearchStatus = SearchStatus.AuthenticationError;
                Logger.LogError("Search submission failed due to Authentication", e);
            }
            catch (Exception e)
            {
                this.ActiveSearchStatus = SearchStatus.UnknownError;
                Logger.LogError("Search submission failed : ", e);
            }

            // Reached after every catch as well, so the progress bar hides even when a search was
            // cancelled or failed, unless a newer search has started since.
            if (version == this._searchVersion)
            {
                this.IsProgressBarVisible = false;
            }
        }

        public ObservableCollection<object> SearchResults
        {
            get => this._searchResults;

            set
            {
                // Only a different collection object raises PropertyChanged; changes to items
                // inside the same collection rely on the collection's own notifications.
                if (this._searchResults != value)
                {
                    this._searchResults = value;
                    this.OnPropertyChanged();
                }
            }
        }

        public SearchStatus ActiveSearchStatus
        {
            get => this._searchStatus;
            set
            {
                // An equal status is ignored, so bindings see no repeated notification.
                if (this._searchStatus == value)
                {
                    return;
                }

                this._searchStatus = value;
                this.OnPropertyChanged();
            }
        }

        /// <summary>
        /// Clearing QueryText runs CancelCommand through its setter when the text was not already
        /// blank, which also hides the popup; the explicit hide covers a query that was already
        /// empty.
        /// </summary>
        private void SelectResult(object result)
        {
            this.SelectedResult = result;
            this.QueryText = string.Empty;
            this.HidePopupCommand.Execute(null);
        }

        public event EventHandler<object> SelectedResultChanged;

        protected virtual void OnSelectedResultChanged()
        {
            // The newly selected result is passed as the event argument and may be null.
            this.SelectedResultChanged?.Invoke(this, this.SelectedResult);
        }

        public object SelectedResult
        {
            get => this._selectedResult;
            private set
            {
                try
                {
                    // Objects compare by reference here, so selecting the same instance again
                    // raises nothing.
                    if (this._selectedResult != value)
                    {
                        this._selectedResult = value;
                        this.OnPropertyChanged();
                        this.OnSelectedResultChanged();
                    }
                }
                catch (Exception e)
                {
                    // Exceptions from PropertyChanged or SelectedResultChanged subscribers are
                    // logged and not rethrown.
                    Logger.LogError(e);
                }
            }
        }

        public string QueryText
        {
            get => this._queryText;
            set
            {
                try
                {
                    if (this._queryText != value)
                    {
                        this._queryText = value;
                        this.OnPropertyChanged();

                        // A blank or whitespace query such as "  " is still stored and notified,
                        // then cancels and hides instead of searching.
                        if (string.IsNullOrWhiteSpace(this._queryText))
                        {
                            this.CancelCommand.Execute(null);
                            return;
                        }

                        // The popup is shown before the search command runs, so it is already
                        // visible while results load.
                        this.ShowPopupCommand.Execute(null);
                        this.SearchCommand.Execute(value);
                    }
                }
                catch (Exception e)
                {
                    Logger.LogError(e);
                }
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void OnPropertyChanged([CallerMemberName]string propertyName = null)
        {
            try
            {
                // Exceptions from subscribers are logged and not rethrown, so the setter that
                // raised the change carries on.
                this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
            }
            catch (Exception e)
            {
                Logger.LogError(e);
            }
        }

        /// <summary>
        /// Only the provider is released, and only when it implements IDisposable; later calls do
        /// nothing because _isDisposed is set.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!this._isDisposed)
            {
                if (disposing)
                {
                    (this.SearchProvider as IDisposable)?.Dispose();
                }

                this._isDisposed = true;
            }
        }

        public void Dispose()
        {
            this.Dispose(true);
        }
    }
}
