/*
 * Backs a searchable list of wrapper formulas. The search text and category drive
 * SearchWrapperFormulaList, which cancels earlier background workers, clears the list and starts a
 * worker that fetches results from ServiceManager; on completion it fills Functions with
 * WrapperFormulaViewModel items. Picking an item raises WrapperFunctionSelected with its
 * definition and shortcut. Two locks are shared: _displayPropertyMutex guards the bound
 * collections and flags, and _workeMutex guards the list of tracked workers. InsertMode swaps
 * Categories between the query and screening lists, and setting SearchCategory itself starts a new
 * search.
 */
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.FuelService.Models;
using static BelreVo.TaskPane.FuelService.Models.Formula;
using BelreVo.TaskPane.FuelService.Services;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Insert.Properties;
using BelreVo.Utilities.Atlas;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows.Input;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
	public class WrapperFunctionViewModel : ViewModelBase
	{

		#region Fields
		private ObservableCollection<string> _categories;
		private string _searchString;
		/// <summary>
		/// Starts on the key-functions category, which ExecuteSearch treats specially once search
		/// text is entered.
		/// </summary>
		private string _searchCategory = Resources.KeyFunctions;
		private bool _resetScroll;
		private bool _noSearchResults;
		private bool _isLoading;
		private FormulaListServiceArgs.InsertModeEnum _insertMode;

		private readonly object _displayPropertyMutex = new object();
		private readonly object _workeMutex = new object();
		/// <summary>
		/// Workers still tracked for cancellation; each new search cancels and forgets all of them,
		/// and a successful completion removes its own entry.
		/// </summary>
		private readonly List<BackgroundWorker> _workers = new List<BackgroundWorker>();
		#endregion


		#region Properties

		public ObservableCollection<string> FqlCategories { get; set; }
		public ObservableCollection<string> ScreeningCategories { get; set; }

		public ObservableCollection<string> Categories
		{
			get
			{
				return _categories;
			}
			set
			{
				_categories = value;
				OnPropertyChanged(nameof(Categories));
			}
		}

		public ObservableCollection<WrapperFormulaViewModel> Functions { get; set; }

		public string SearchString
		{
			get
			{
				return _searchString;
			}
			set
			{
				_searchString = value;
				OnPropertyChanged(nameof(SearchString));
			}
		}

		public string SearchCategory
		{
			get
			{
				return _searchCategory;
			}
			set
			{
				_searchCategory = value;
				// The setter reruns the search with the current text before notifying, so every
				// category switch triggers a fetch.
				SearchWrapperFormulaList(SearchString);
				OnPropertyChanged(nameof(SearchCategory));
			}
		}

		public bool ResetScroll
		{
			get
			{
				return _resetScroll;
			}
			set
			{
				// Only true has an effect: the flag drops to false and rises again, so bindings
				// see a change even when it was already true.
				if (value)
				{
					_resetScroll = false;
					OnPropertyChanged(nameof(ResetScroll));
					_resetScroll = true;
					OnPropertyChanged(nameof(ResetScroll));
				}
			}
		}

		public bool NoSearchResults
		{
			get
			{
				return _noSearchResults;
			}
			set
			{
				_noSearchResults = value;
				OnPropertyChanged(nameof(NoSearchResults));
			}
		}

		public bool IsLoading
		{
			get
			{
				return _isLoading;
			}
			set
			{
				_isLoading = value;
				OnPropertyChanged(nameof(IsLoading));
			}
		}

		public string DataType { get; set; }

		public FormulaListServiceArgs.InsertModeEnum InsertMode
		{
			get
			{
				return _insertMode;
			}
			set
			{
				_insertMode = value;
				// Categories points at the chosen collection itself, so items added later by
				// SetWrapperCategories appear in the bound list.
				switch (_insertMode)
				{
					case FormulaListServiceArgs.InsertModeEnum.Screening:
						Categories = ScreeningCategories;
						break;
					default:
						Categories = FqlCategories;
						break;
				}
			}
		}
		#endregion


		#region Ctor
		public WrapperFunctionViewModel()
		{
			lock (_displayPropertyMutex)
			{
				FqlCategories = new ObservableCollection<string>();
				ScreeningCategories = new ObservableCollection<string>();
				Categories = FqlCategories;
				Functions = new ObservableCollection<WrapperFormulaViewModel>();
				IsLoading = false;
			}
		}
		#endregion


		#region Public methods

		public void SetWrapperCategories(List<string> fqlCategories, List<string> screeningCategories)
		{
			lock (_displayPropertyMutex)
			{
				// fqlCategories must be non-null, while a null screeningCategories is skipped;
				// entries are appended, so repeated calls add duplicates.
				foreach (var category in fqlCategories)
				{
					FqlCategories.Add(category);
				}

				if (screeningCategories != null)
				{
					foreach (var category in screeningCategories)
					{
						ScreeningCategories.Add(category);
					}
				}
			}
		}

		public void ClearSearchString()
		{
			lock (_displayPropertyMutex)
			{
				SearchString = "";
			}
		}

		public void ResetScrollPosition()
		{
			lock (_displayPropertyMutex)
			{
				ResetScroll = true;
			}
		}
		#endregion


		#region Private methods
		private void FunctionSelected(object sender, WrapperFormulaViewModel.WrapperSelectedEventArgs e)
		{
			// Only senders that are WrapperFormulaViewModel instances are forwarded; anything else
			// is ignored.
			WrapperFormulaViewModel vm = sender as WrapperFormulaViewModel;
			if (vm != null)
			{
				this.WrapFormula(vm.Definition, e.Shortcut);
			}
		}

		public event EventHandler<WrapperFunctionSelectedEventArgs> WrapperFunctionSelected;

		private void WrapFormula(FormulaDefinitionViewModel vm, Shortcut shortcut)
		{
			if (this.WrapperFunctionSelected != null && vm != null)
			{
				this.WrapperFunctionSelected(this, new WrapperFunctionSelectedEventArgs(vm, shortcut));
			}
		}



		public void DoSearch()
		{
			this.ExecuteSearch();
		}

		private void ExecuteSearch()
		{
			try
			{
				lock (_displayPropertyMutex)
				{
					// With text entered on the key-functions category, the category becomes All,
					// and that setter runs the search. Returning avoids a second search: text
					// "sum" on key functions gives one search under All.
					if (string.IsNullOrEmpty(SearchString) == false && SearchCategory == Resources.KeyFunctions)
					{
						SearchCategory = "All";
						return;
					}
				}

				// Otherwise the search runs directly with the current text, including empty text.
				this.SearchWrapperFormulaList(SearchString);
			}
			catch (Exception ex)
			{
				TPLogger.Error("Error executing wrapper search", ex);
			}
		}

		private void ClearSearch()
		{
			lock (_displayPropertyMutex)
			{
				SearchString = "";
			}
			ExecuteSearch();
		}

		private void SearchWrapperFormulaList(string searchString)
		{
			// Earlier workers are cancelled first, so their late results are dropped in
			// RunWorkerCompleted instead of overwriting this search.
			lock (_workeMutex)
			{
				foreach (var runningWorker in _workers)
				{
					runningWorker.CancelAsync();
				}
				_workers.Clear();
			}

			lock (_displayPropertyMutex)
			{
				foreach (var wffvm in Functions)
				{
					// Handlers are detached before clearing, so items already removed can no
					// longer raise a selection.
					wffvm.Selected -= FunctionSelected;
				}
				Functions.Clear();
				NoSearchResults = false;
			}

			// Cancellation support must be enabled for CancelAsync from a later search to be
			// allowed on this worker.
			BackgroundWorker worker = new ContextCheckingBackgroundWorker();
			worker.WorkerSupportsCancellation = true;
			worker.DoWork += (o, e) =>
			{
				BackgroundWorker bw = o as BackgroundWorker;
				// Checked before and after the service call, so a search superseded during the
				// fetch reports Cancelled and its results are ignored.
				if (bw != null && bw.CancellationPending)
				{
					e.Cancel = true;
					return;
				}

				lock (_displayPropertyMutex)
				{
					IsLoading = true;
				}

				// searchString is captured from the call, but SearchCategory, DataType and
				// InsertMode are read when the worker runs.
				e.Result = ServiceManager.GetWrapperFormulaList(new WrapperFormulaListServiceArgs(searchString, SearchCategory, DataType, InsertMode));

				if (bw != null && bw.CancellationPending)
				{
					e.Cancel = true;
				}
			};
			worker.RunWorkerCompleted += (o, e) =>
			{
				try
				{
					// A cancelled worker returns without touching the list or IsLoading and leaves
					// both to the newer search.
					if (e.Cancelled)
					{
						return;
					}

					if (e.Error != null)
					{
						TPLogger.Error("Error getting wrapper formula list", e.Error);
						IsLoading = false;
						return;
					}
					else
					{
						// Only successful workers remove themselves; cancelled or failed ones stay
						// listed until the next search clears the list.
						lock (_workeMutex)
						{
							BackgroundWorker bgW = o as BackgroundWorker;
							if (bgW != null)
							{
								_workers.Remove(bgW);
							}
						}
					}

					var vms = ((FormulaListResults)e.Result).Formulas;
					lock (_displayPropertyMutex)
					{
						// Cleared again before filling; NoSearchResults becomes true only when the
						// service returned zero formulas.
						Functions.Clear();
						foreach (var v in vms)
						{
							WrapperFormulaViewModel wffvm = new WrapperFormulaViewModel(new FormulaDefinitionViewModel(v));
							wffvm.Selected += FunctionSelected;
							Functions.Add(wffvm);
						}

						IsLoading = false;
						NoSearchResults = (vms.Count == 0);
					}
				}
				catch (Exception ex)
				{
					// A failure while building the list still ends the loading state.
					lock (_displayPropertyMutex)
					{
						IsLoading = false;
					}
					TPLogger.Error("Error processing wrapper formula list", ex);
				}
			};
			worker.RunWorkerAsync();

			// Registered after starting, so the next search can cancel it.
			lock (_workeMutex)
			{
				_workers.Add(worker);
			}
		}

		private ICommand _searchCommand;
		public ICommand SearchCommand
		{
			get
			{
				// Each command is created on first read and reused afterwards.
				if (_searchCommand == null)
					_searchCommand = new RelayCommand(o => this.ExecuteSearch());

				return _searchCommand;
			}
		}

		private ICommand _clearSearchCommand;
		public ICommand ClearSearchCommand
		{
			get
			{
				if (_clearSearchCommand == null)
					_clearSearchCommand = new RelayCommand(o => this.ClearSearch());

				return _clearSearchCommand;
			}
		}

		public event EventHandler Canceled;
		private ICommand _cancelCommand;
		public ICommand CancelCommand
		{
			get
			{
				if (_cancelCommand == null)
					_cancelCommand = new RelayCommand(o => this.Canceled?.Invoke(this, EventArgs.Empty));

				return _cancelCommand;
			}
		}

		public class WrapperFunctionSelectedEventArgs : EventArgs
		{
			public WrapperFunctionSelectedEventArgs(FormulaDefinitionViewModel formulaDefinitionViewModel, Shortcut shortcut)
			{
				this.FormulaDefinitionViewModel = formulaDefinitionViewModel;
				this.Shortcut = shortcut;
			}

			public FormulaDefinitionViewModel FormulaDefinitionViewModel { get; set; }

			public Shortcut Shortcut { get; set; }
		}
		#endregion
	}
}
