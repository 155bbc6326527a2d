using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Input;
using DMUtilities;
using SDMUtilities.Models;
using SDMUtilities.Utilities;

namespace BelreVo.SDM.WPF.ViewModels.Specialized
{
	/// <summary>
	/// Base class for a view model type that contains searching feature.
	/// This view model is aimed for those document view type not natively supporting
	/// search functionality from browser library. E.g., chart and table.
	/// All document model supporting search functionality but wishing to display in a certain way of the
	/// UI sense should also derived from this class.
	/// </summary>
	/// <typeparam name="T">Type of the behind document</typeparam>
	public abstract class DocumentSearchingViewModel<T> : DocumentSearchingViewModel
	{
		/// <summary>
		/// Gets behind document
		/// </summary>
		protected readonly T Document;

		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="document">Behind document</param>
		protected DocumentSearchingViewModel(T document)
		{
			Document = document;
		}
	}

	/// <summary>
	/// Base class for a view model type that contains searching feature.
	/// This view model is aimed for those document view type not natively supporting
	/// search functionality from browser library. E.g., chart and table.
	/// All document model supporting search functionality but wishing to display in a certain way of the
	/// UI sense should also derived from this class.
	/// </summary>
	/// <seealso cref="DocumentSearchingViewModel{T}"/>
	/// <seealso cref="DocumentNavigationViewModel"/>
	public abstract class DocumentSearchingViewModel : ViewModelBase
	{
		private string _currentSearchTerm;
		private string _searchResultMessage;
		private bool _shouldSearchWithCaseMatching;
		private bool _shouldSearchWithWholeWord;
		private bool _shouldShowSearchSection;

		private SearchParameters _previousSearch;

		private static readonly ObservableCollection<string> _searchTerms;

		private ICommand _searchExecutionCommand;
		private ICommand _SearchNextCommand;
		private ICommand _SearchPrevCommand;
		private ICommand _closeSearchViewCommand;

		#region Constructors

		/// <summary>
		/// The term list is static, so every search panel shares one list; it is seeded once from
		/// the saved keywords, skipping duplicates.
		/// </summary>
		static DocumentSearchingViewModel() {
			_searchTerms = new ObservableCollection<string>();

			foreach (string term in AppEnvironment.Instance.SettingsViewModel.TableSearchKeywords) {
				if (!_searchTerms.Contains(term)) {
					_searchTerms.Add(term);
				}
			}
		}

		/// <summary>
		/// Constructor
		/// </summary>
		protected DocumentSearchingViewModel()
		{
		}

		#endregion

		#region Observable Public Bindable Properties

		public ObservableCollection<string> SearchTerms => _searchTerms;


		/// <summary>
		/// Gets or Sets whether to show search section.
		/// </summary>
		public bool ShouldShowSearchSection {
			get => _shouldShowSearchSection;
			set
			{
				if (_shouldShowSearchSection != value) {
					UsageLogger.Log(value ? SdmUsageEvent.ShowSearchSection : SdmUsageEvent.HideSearchSection);
				}
				_shouldShowSearchSection = value;
				ClearSearch();
				OnPropertyChanged("ShouldShowSearchSection");
			}
		}

		/// <summary>
		/// Gets or sets whether to search keyword by whole word match.
		/// </summary>
		public bool ShouldSearchWithWholeWord {
			get => _shouldSearchWithWholeWord;
			set
			{
				_shouldSearchWithWholeWord = value;
				OnPropertyChanged("ShouldSearchWithWholeWord");
			}
		}

		/// <summary>
		/// Gets or sets whether to search keyword with case-sensitive matching.
		/// </summary>
		public bool ShouldSearchWithCaseMatching {
			get => _shouldSearchWithCaseMatching;
			set
			{
				_shouldSearchWithCaseMatching = value;
				OnPropertyChanged("ShouldSearchWithCaseMatching");
			}
		}

		/// <summary>
		/// Gets or sets the search term.
		/// </summary>
		public string CurrentSearchTerm {
			get => _currentSearchTerm;
			set
			{
				_currentSearchTerm = value;
				OnPropertyChanged("CurrentSearchTerm");
			}
		}

		/// <summary>
		/// Gets or sets the search result message.
		/// </summary>
		public string SearchResultMessage {
			get => _searchResultMessage;
			set
			{
				_searchResultMessage = value;
				OnPropertyChanged("SearchResultMessage");
			}
		}

		/// <summary>
		/// Gets the command to execute search action
		/// </summary>
		public ICommand SearchExecutionCommand =>
			_searchExecutionCommand ?? (_searchExecutionCommand = new RelayCommand(SearchExecutionWrapper));

		/// <summary>
		/// Gets the command to search and go to the location of the next occurred term.
		/// </summary>
		public ICommand SearchNextCommand =>
			_SearchNextCommand ?? (_SearchNextCommand = new RelayCommand(SearchNext, CanSearchNextImpl));

		/// <summary>
		/// Gets the command to search and go to the location of the previous occurred term.
		/// </summary>
		public ICommand SearchPrevCommand =>
			_SearchPrevCommand ?? (_SearchPrevCommand = new RelayCommand(SearchPrev, CanSearchPrevImpl));

		#endregion

		/// <summary>
		/// Toggles state of whether display searching bar or not.
		/// </summary>
		public void ToggleSearchMode() {
			ShouldShowSearchSection = !ShouldShowSearchSection;
		}

		/// <summary>
		/// Search or switch occurrence (if already search previously) from a back-end document using search term provided by user.
		/// </summary>
		/// <param name="direction">Direction to traverse the text.</param>
		private void PerformNewOrExistingSearch(SearchDirection direction = SearchDirection.Forward)
		{
			// Locks on this instance so a new search and a step through matches never run at once
			// on the same view model.
			lock (this) {
				var parameters = new SearchParameters(this);
				// A null, empty or blank term only resets the search state; nothing is searched
				// and OnSearchCompleted is not raised.
				if (!parameters.IsValid) {
					ClearSearch();
					return;
				}

				// Equality compares the hashes of term and options, so changing only the case or
				// whole-word option also starts a new search, while the same term with the same
				// options steps to the next or previous match.
				if (parameters != _previousSearch) {
					PerformNewSearch(parameters);
					// Stored only after the search ran, so the next call with the same parameters
					// steps through matches instead of searching again.
					_previousSearch = parameters;
				} else {
					GoToExistingMatch(direction);
				}

				OnSearchCompleted();
			}
		}

		/// <summary>
		/// Performs a new search.
		/// </summary>
		/// <param name="newSearch">A new parameter package.</param>
		private void PerformNewSearch(SearchParameters newSearch)
		{
			bool isMatchFound;
			// The progress bar is disposed before any "no matches" message is shown.
			using (AppEnvironment.Instance.ShowAsyncProgressBar()) {
				SearchResultMessage = null;
				isMatchFound = newSearch.Execute(this);
			}

			// A term with no matches is not added to the remembered terms, yet it is still kept as
			// the previous search, so repeating it steps instead of searching again.
			if (!isMatchFound) {
				AppEnvironment.Instance.ShowMessage("No matches were found.", SdmInfoBarType.Warning);
				return;
			}

			// Skips duplicates; since the list is shared, a term added here shows up in every
			// panel.
			if (!SearchTerms.Contains(newSearch.SearchTerm)) {
				SearchTerms.Add(newSearch.SearchTerm);
			}
		}

		/// <summary>
		/// Goes to existing match in the traverse direction sepected.
		/// </summary>
		/// <param name="direction">Direction to traverse the text.</param>
		private void GoToExistingMatch(SearchDirection direction)
		{
			// Any other direction value does nothing.
			switch (direction) {
				case SearchDirection.Forward:
					SearchNextImpl();
					break;
				case SearchDirection.Backward:
					SearchPrevImpl();
					break;
			}
		}


		/// <summary>
		/// Search from a back-end document using search term provided by user.
		///
		/// This method is essentially to perform search job from SearchExecutionCommand.
		/// </summary>
		private void SearchExecutionWrapper(object o)
		{
			UsageLogger.Log(SdmUsageEvent.TableSearch);
			PerformNewOrExistingSearch();
		}

		/// <summary>
		/// Go to the location of the next occurred term.
		/// </summary>
		private void SearchNext()
		{
			UsageLogger.Log(SdmUsageEvent.TableSearchNext);
			// Runs a full search when the term or options changed since the last search, otherwise
			// moves forward to the next match.
			PerformNewOrExistingSearch();
		}

		/// <summary>
		/// Go to the location of the previous occurred location for the term. 
		/// </summary>
		private void SearchPrev()
		{
			UsageLogger.Log(SdmUsageEvent.TableSearchPrevious);
			PerformNewOrExistingSearch(SearchDirection.Backward);
		}

		/// <summary>
		/// Search backward in the backend text.
		/// </summary>
		protected abstract void SearchPrevImpl();

		/// <summary>
		/// Search forward in the backend text.
		/// </summary>
		protected abstract void SearchNextImpl();

		/// <summary>
		/// Search from the current selection
		/// </summary>
		/// <param name="term">Keyword to search</param>
		/// <param name="shouldSearchWithWholeWord">Whether to perform whole-word only search.</param>
		/// <param name="shouldSearchWithCaseMatching">Whether to perform case-sensitive search.</param>
		protected abstract bool Search(string term, bool shouldSearchWithWholeWord, bool shouldSearchWithCaseMatching);

		/// <summary>
		/// Called when a set of search is completed.
		/// </summary>
		protected virtual void OnSearchCompleted()
		{
		}

		/// <summary>
		/// Called to evaluate if a search next action can be performed.
		/// </summary>
		protected virtual bool CanSearchNextImpl()
		{
			return true;
		}

		/// <summary>
		/// Called to evaluate if a search prev action can be performed.
		/// </summary>
		protected virtual bool CanSearchPrevImpl()
		{
			return true;
		}

		/// <summary>
		/// Clear search state for this view model.
		/// </summary>
		public virtual void ClearSearch()
		{
			// Resetting to the default value makes the next valid request run a new search rather
			// than a step.
			_previousSearch = default(SearchParameters);
			CurrentSearchTerm = null;
			SearchResultMessage = null;
		}

		private void CloseSearchViewImpl(object o)
		{
			ClearSearch();
			ShouldShowSearchSection = false;
		}

		#region Enums

		protected enum SearchDirection
		{
			Forward,
			Backward
		}

		#endregion

		#region Structures

		private struct SearchParameters
		{
			private readonly int _parameterHash;

			public readonly bool IsValid;

			public readonly string SearchTerm;
			public readonly bool ShouldSearchWithCaseMatching;
			public readonly bool ShouldSearchWithWholeWord;

			public SearchParameters(DocumentSearchingViewModel vm)
			{
				// Trimmed, so "abc " and "abc" count as the same search.
				SearchTerm = vm.CurrentSearchTerm?.Trim();
				ShouldSearchWithCaseMatching = vm.ShouldSearchWithCaseMatching;
				ShouldSearchWithWholeWord = vm.ShouldSearchWithWholeWord;

				// For example "abc", case on, whole word off gives the key "abc|True|False"; the
				// options are part of the key, so toggling one changes the hash.
				string searchKey = $"{SearchTerm}|{ShouldSearchWithCaseMatching}|{ShouldSearchWithWholeWord}";
				_parameterHash = searchKey.GetHashCode();

				// Checked after trimming, so a term made only of spaces is invalid.
				IsValid = !string.IsNullOrEmpty(SearchTerm);
			}

			public bool Execute(DocumentSearchingViewModel vm)
			{
				return vm.Search(SearchTerm, ShouldSearchWithWholeWord, ShouldSearchWithCaseMatching);
			}

			#region Overrides

			public override int GetHashCode()
			{
				return _parameterHash;
			}

			#endregion

			#region Operators

			public static bool operator ==(SearchParameters lhs, SearchParameters rhs)
			{
				return lhs.Equals(rhs);
			}

			public static bool operator !=(SearchParameters lhs, SearchParameters rhs)
			{
				return !lhs.Equals(rhs);
			}

			public override bool Equals(object obj)
			{
				if (!(obj is SearchParameters)) {
					return false;
				}

				// Equality depends only on the string hash, so two different keys with the same
				// hash would count as equal and the second would step rather than search.
				return GetHashCode() == obj.GetHashCode();
			}

			#endregion
		}

		#endregion
	}
}
