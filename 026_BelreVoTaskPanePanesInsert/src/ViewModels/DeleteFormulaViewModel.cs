/*
 * Loads every library or library-screening formula on a background worker. It groups the formulas
 * into libraries and per-library category lists, and shows the selected library's formulas,
 * filtered by category and sorted by name. Setting SelectedLibrary swaps Categories and selects
 * its first entry, which in turn refilters Formulas. Deleting sends the selected names to
 * ServiceManager in batches of ten on a worker, updating Progress as it goes. Afterwards it drops
 * the deleted formulas from _allFormulas, rebuilds the lists, and restores the previous library
 * and category where they still exist. Initialized reports whether the load succeeded.
 */
using BelreVo.Utilities.Atlas;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Collections.ObjectModel;
using BelreVo.TaskPane.FuelService.Models;
using System.Windows.Input;
using System.ComponentModel;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.FuelService.Services;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Insert.Properties;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
	public class DeleteFormulaViewModel : ViewModelBase
	{
		public DeleteFormulaViewModel(bool isScreening)
		{
			IsScreening = isScreening;
			InitializeData();
		}
		/// <summary>
		/// Disposes every loaded formula view model, including those not in the current Formulas
		/// view.
		/// </summary>
		protected override void OnDispose()
		{
			foreach (FormulaDefinitionViewModel fdvm in _allFormulas)
			{
				fdvm.Dispose();
			}

			base.OnDispose();
		}

		#region fields
		/// <summary>
		/// IsSuccess is false when the load reported an error, returned no result, or threw while
		/// building the lists.
		/// </summary>
		public class InitializationEventArgs : EventArgs
		{
			public bool IsSuccess { get; set; }
		}
		
		public event EventHandler<InitializationEventArgs> Initialized;

		/// <summary>
		/// Set by the constructor before InitializeData, it picks the insert mode of the load and
		/// is passed with every delete batch.
		/// </summary>
		public bool IsScreening
		{
			get;
			set;
		}

		/// <summary> 
		/// Gets or sets the libraries.  
		/// </summary> 
		/// <value>The libraries.</value> 
		private ObservableCollection<string> _libraries = new ObservableCollection<string>();
		public ObservableCollection<string> Libraries
		{
			get
			{
				return _libraries;
			}
			set
			{
				_libraries = value;
				OnPropertyChanged("Libraries");
			}
		}

		/// <summary> 
		/// Gets or sets the selected library.  
		/// </summary> 
		/// <value>The selected library.</value> 
		private string _selectedLibrary;
		public string SelectedLibrary
		{
			get
			{
				return _selectedLibrary;
			}
			set
			{
				_selectedLibrary = value;
				OnPropertyChanged("SelectedLibrary");
				// One assignment cascades: FilterByLibrary sets Categories and SelectedCategory,
				// whose setter runs FilterByCategory, so all three lists are rebuilt.
				FilterByLibrary();
			}
		}


		/// <summary> 
		/// Gets or sets the categories.  
		/// </summary> 
		/// <value>The categories.</value> 
		private ObservableCollection<string> _categories;
		public ObservableCollection<string> Categories
		{
			get
			{
				return _categories;
			}
			set
			{
				_categories = value;
				OnPropertyChanged("Categories");
			}
		}

		/// <summary> 
		/// Gets or sets the selected category.  
		/// </summary> 
		/// <value>The selected category.</value> 
		private string _selectedCategory;
		public string SelectedCategory
		{
			get
			{
				return _selectedCategory;
			}
			set
			{
				_selectedCategory = value;
				OnPropertyChanged("SelectedCategory");
				// Every assignment refilters, even with an unchanged value, and refiltering clears
				// IsSelected on every formula.
				FilterByCategory();
			}
		}

		/// <summary> 
		/// Gets or sets the formulas.  
		/// </summary> 
		/// <value>The formulas.</value> 
		private ObservableCollection<FormulaDefinitionViewModel> _formulas;
		public ObservableCollection<FormulaDefinitionViewModel> Formulas
		{
			get
			{
				return _formulas;
			}
			set
			{
				_formulas = value;
				OnPropertyChanged("Formulas");
			}
		}


		/// <summary>
		/// Maps a library name to its category list. Each list starts with "All", followed by
		/// categories in first-seen order, and the same collection instance is what gets assigned
		/// to Categories.
		/// </summary>
		private Dictionary<string, ObservableCollection<string>> CategoryMap = new Dictionary<string, ObservableCollection<string>>();
		/// <summary>
		/// Every loaded formula, including those that SetupLists skips; Formulas is only a
		/// filtered, sorted view of it.
		/// </summary>
		private List<FormulaDefinitionViewModel> _allFormulas = new List<FormulaDefinitionViewModel>();

		/// <summary> 
		/// Gets the delete selected formulas command.  
		/// </summary> 
		/// <value>The delete selected formulas command.</value> 
		private ICommand _deleteSelectedFormulasCommand;
		public ICommand DeleteSelectedFormulasCommand
		{
			get
			{
				return _deleteSelectedFormulasCommand ?? (_deleteSelectedFormulasCommand = new RelayCommand(o => DeleteSelectedFormulas()));
			}
		}

		/// <summary> 
		/// Gets the delete selected category command.  
		/// </summary> 
		/// <value>The delete selected category command.</value> 
		private ICommand _deleteSelectedCategoryCommand;
		public ICommand DeleteSelectedCategoryCommand
		{
			get
			{
				return _deleteSelectedCategoryCommand ?? (_deleteSelectedCategoryCommand = new RelayCommand(o => DeleteSelectedCategory()));
			}
		}

		/// <summary>
		/// For 23 selected names the batches are 10, 10 and 3.
		/// </summary>
		private static int DELETE_GROUP_SIZE = 10;

		/// <summary> 
		/// Gets the open page command.  
		/// </summary> 
		/// <value>The open page command.</value> 
		private ICommand _launchDeleteFormulasOaPageCommand;
		public ICommand LaunchDeleteFormulasOaPageCommand
		{
			get
			{
				return _launchDeleteFormulasOaPageCommand ?? (_launchDeleteFormulasOaPageCommand = new RelayCommand(o => LaunchDeleteFormulasOaPage()));
			}
		}

		/// <summary> 
		/// Gets or sets the is progress visible.  
		/// 
		/// This is used to indicate that updating is in progress
		/// </summary> 
		/// <value>The is progress visible.</value> 
		private bool _isProgressVisible;
		public bool IsProgressVisible
		{
			get
			{
				return _isProgressVisible;
			}
			set
			{
				_isProgressVisible = value;
				OnPropertyChanged("IsProgressVisible");
			}
		}

		/// <summary> 
		/// Gets or sets the progress.  
		/// </summary> 
		/// <value>The progress.</value> 
		private double _progress;
		public double Progress
		{
			get
			{
				return _progress;
			}
			set
			{
				_progress = value;
				OnPropertyChanged("Progress");
			}
		}
		#endregion fields

		/// <summary>
		/// Initializes this instance.
		/// </summary>
		void InitializeData()
		{
			BackgroundWorker bgw = new ContextCheckingBackgroundWorker();
			bgw.DoWork += delegate(Object sender, DoWorkEventArgs args)
			{
				FormulaListServiceArgs svcArgs = new FormulaListServiceArgs("");
				svcArgs.SetSearchModeEnum(FormulaListServiceArgs.SearchModeEnum.All);
				if (IsScreening)
				{
					svcArgs.SetInsertModeEnum(FormulaListServiceArgs.InsertModeEnum.LibraryScreening);
				}
				else
				{
					svcArgs.SetInsertModeEnum(FormulaListServiceArgs.InsertModeEnum.Library);
				}
				args.Result = ServiceManager.GetFormulaList(svcArgs);
			};

			// On a worker error or a non-FormulaListResults result, CloseOnError raises
			// Initialized with IsSuccess false and no lists are built.
			bgw.RunWorkerCompleted += delegate(object sender, RunWorkerCompletedEventArgs args)
			{
				try
				{
					if (args.Error != null)
					{
						TPLogger.Error("Error getting save formula info", args.Error);
						CloseOnError();
						return;
					}

					FormulaListResults result = args.Result as FormulaListResults;
					if (result == null)
					{
						TPLogger.Error("No result from save formula info");
						CloseOnError();
						return;
					}

					// build sorted list
					foreach (Formula formula in result.Formulas)
					{
						// Added in service order; sorting happens later, per view, in
						// FilterByCategory.
						_allFormulas.Add(new FormulaDefinitionViewModel(formula));
					}
					SetupLists();

					if (Initialized != null)
					{
						Initialized(this, new InitializationEventArgs { IsSuccess = true });
					}
				}
				catch (Exception ex)
				{
					TPLogger.Error("Error trying to launch save dialog", ex);
					CloseOnError();
					return;

				}

			};

			bgw.RunWorkerAsync();

		}

		/// <summary>
		/// Setups the lists.
		/// </summary>
		void SetupLists()
		{
			try
			{
				Libraries.Clear();
				CategoryMap.Clear();

				foreach (FormulaDefinitionViewModel fdvm in _allFormulas)
				{
					// A formula with no first source, name or custom category adds no library or
					// category entry, but it stays in _allFormulas.
					if (fdvm.Sources == null || fdvm.Sources.Count == 0 || string.IsNullOrWhiteSpace(fdvm.Name) || string.IsNullOrWhiteSpace(fdvm.CustomCategory) || string.IsNullOrWhiteSpace(fdvm.Sources[0]))
					{
						continue;
					}
					string library = fdvm.Sources[0];
					if (!Libraries.Contains(library))
					{
						Libraries.Add(library);
					}
					if (!CategoryMap.ContainsKey(library))
					{
						CategoryMap[library] = new ObservableCollection<string>();
						CategoryMap[library].Add("All");
					}
					if (!CategoryMap[library].Contains(fdvm.CustomCategory))
					{
						CategoryMap[library].Add(fdvm.CustomCategory);
					}
				}
				// Only selects on first setup. After a delete SelectedLibrary is still set, so
				// DeleteSelectedFormulasComplete does the reselecting itself.
				if (Libraries.Count > 0 && SelectedLibrary == null)
				{
					SelectedLibrary = Libraries[0];
					FilterByLibrary();
				}
			}
			catch (Exception ex)
			{
				TPLogger.Error(ex);
			}
		}

		/// <summary>
		/// Closes the on error.
		/// </summary>
		private void CloseOnError()
		{
			if (Initialized != null)
			{
				Initialized(this, new InitializationEventArgs { IsSuccess = false });
			}
		}

		/// <summary>
		/// Filters the by library.
		/// </summary>
		void FilterByLibrary()
		{
			try
			{
				if (SelectedLibrary == null || !CategoryMap.ContainsKey(SelectedLibrary))
				{
					return;
				}

				// Categories becomes the map's own collection, not a copy.
				Categories = CategoryMap[SelectedLibrary];

				if (Categories.Count > 0)
				{
					// Categories[0] is "All" for every map entry, so each library switch shows the
					// whole library.
					SelectedCategory = Categories[0];
				}
			}
			catch (Exception ex)
			{
				TPLogger.Error(ex);
			}
		}


		/// <summary>
		/// Compares the formula definitions by name.
		/// </summary>
		/// <param name="a">a.</param>
		/// <param name="b">The b.</param>
		/// <returns>System.Int32.</returns>
		private static int CompareFormulaDefinitionsByName(FormulaDefinitionViewModel a, FormulaDefinitionViewModel b) => string.Compare(a.Name, b.Name);


		/// <summary>
		/// Filters the by category.
		/// </summary>
		void FilterByCategory()
		{
			try
			{
				List<FormulaDefinitionViewModel> tempSortedFormula = new List<FormulaDefinitionViewModel>();
				foreach (FormulaDefinitionViewModel fdvm in _allFormulas)
				{
					fdvm.IsSelected = false; // reset the previous selection
					// With SelectedCategory null the filtered list comes out empty.
					if (fdvm.Sources != null && fdvm.Sources.Count > 0 && fdvm.Sources[0] == SelectedLibrary && SelectedCategory != null)
					{
						// A prefix match, so "Equity" also matches a formula whose category is
						// "Equity Valuation"; "All" matches every formula in the library.
						if (SelectedCategory == "All" || (fdvm.CustomCategory != null && fdvm.CustomCategory.StartsWith(SelectedCategory)))
						{
							tempSortedFormula.Add(fdvm);
						}
					}
				}

				// string.Compare sorts null names first.
				tempSortedFormula.Sort(CompareFormulaDefinitionsByName);
				Formulas = new ObservableCollection<FormulaDefinitionViewModel>(tempSortedFormula);
			}
			catch (Exception ex)
			{
				TPLogger.Error(ex);
			}
		}


		/// <summary>
		/// Deletes the selected category.
		/// </summary>
		private void DeleteSelectedCategory()
		{
			try
			{
				// Formulas is the current filtered view, so with "All" selected this marks every
				// formula in the library.
				if (Formulas.Count == 0) //empty category
				{
					FdsMessageBox.Show(Resources.DeleteFormulaEmptyCatMsg);
					return;
				}

				foreach (FormulaDefinitionViewModel fdvm in Formulas)
				{
					fdvm.IsSelected = true;
				}
				DeleteSelectedFormulas();
			}
			catch (Exception ex)
			{
				TPLogger.Error(ex);
			}
		}

		/// <summary>
		/// Deletes the selected formulas.
		/// </summary>
		private void DeleteSelectedFormulas()
		{
			try
			{
				List<string> formulas = new List<string>();
				// FilterByCategory clears IsSelected on every formula, so only selections made in
				// the current view are collected here.
				for (int i = 0; i < _allFormulas.Count; i++)
				{
					FormulaDefinitionViewModel fdvm = _allFormulas[i];
					if (fdvm.IsSelected)
					{
						formulas.Add(fdvm.Name);
					}
				}
				formulas.Sort();

				if (formulas.Count == 0)
				{
					FdsMessageBox.Show(Resources.DeleteFormulaSelectMsg);
					return;
				}

				if (FdsMessageBox.ShowYesNo(Resources.DeleteFormulaMultipleFormulasDialog + formulas.Count.ToString() + Resources.DeleteFormulaMultipleFormulasDialog2) == FdsMessageBox.YesNo.No)
				{
					return;
				}

				string deleteLibrary = this.SelectedLibrary;
				BackgroundWorker bgw = new ContextCheckingBackgroundWorker();
				bgw.DoWork += delegate(Object o, DoWorkEventArgs e)
				{
					IsProgressVisible = true;
					Progress = 0;
					DeleteFormulasResult result = new DeleteFormulasResult();
					result.DeletedFormulas = new List<string>();
					for (int i = 0; i < formulas.Count; i += DELETE_GROUP_SIZE)
					{
						// The last batch is trimmed: with 23 names, i = 20 and 20 + 10 > 23, so 3
						// names are sent.
						int amountToDelete = DELETE_GROUP_SIZE;
						if (i + amountToDelete > formulas.Count)
						{
							amountToDelete = formulas.Count - i;
						}
						List<string> subset = formulas.GetRange(i, amountToDelete);
						// Every batch targets SelectedLibrary as it was when the delete started.
						DeleteFormulasResult tempResult;
						try
						{
							tempResult = ServiceManager.DeleteFormulas(new DeleteFormulasServiceArgs(deleteLibrary, subset, this.IsScreening));
						}
						catch (Exception ex)
						{
							TPLogger.Error(ex);
							result.ErrorMessage = Resources.DeleteFormulaErrorDeleting;
							// A thrown call stops the remaining batches, but names deleted by
							// earlier batches stay in the result and are still removed from the
							// lists on completion.
							break;
						}
						if (tempResult.DeletedFormulas != null)
						{
							result.DeletedFormulas.AddRange(tempResult.DeletedFormulas);
						}
						if (!string.IsNullOrEmpty(tempResult.ErrorMessage))
						{
							result.ErrorMessage = tempResult.ErrorMessage;
							break;
						}
						// Percentage of names reported deleted: after one batch of a 23-name
						// delete, 10 / 23 × 100 ≈ 43.48.
						Progress = (double)result.DeletedFormulas.Count / (double)formulas.Count * 100.0;
					}

					e.Result = result;
				};

				// The completion handler runs whether the loop finished or broke on an error.
				bgw.RunWorkerCompleted += new RunWorkerCompletedEventHandler(DeleteSelectedFormulasComplete);

				bgw.RunWorkerAsync();
			}
			catch (Exception ex)
			{
				TPLogger.Error(ex);
			}

		}

		/// <summary>
		/// Called when [delete selected formulas complete].
		/// </summary>
		/// <param name="sender">The sender.</param>
		/// <param name="eventArgs">The <see cref="RunWorkerCompletedEventArgs" /> instance containing the event data.</param>
		void DeleteSelectedFormulasComplete(object sender, RunWorkerCompletedEventArgs eventArgs)
		{
			try
			{
				DeleteFormulasResult fdvm = eventArgs.Result as DeleteFormulasResult;
				if (fdvm == null)
				{
					FdsMessageBox.Show(Resources.DeleteFormulaErrorDeleting);
					TPLogger.Error("No response received");
					return; // bail becase of problems.
				}

				// The error is shown first, but any partially deleted names are still processed
				// below.
				if (!string.IsNullOrWhiteSpace(fdvm.ErrorMessage))
				{
					FdsMessageBox.Show(fdvm.ErrorMessage);
				}

				if (fdvm.DeletedFormulas == null || fdvm.DeletedFormulas.Count == 0)
				{
					IsProgressVisible = false;
					return; // bail because there is nothing to delete
				}

				// The success message appears only when every batch finished without an error.
				if (string.IsNullOrWhiteSpace(fdvm.ErrorMessage))
				{
					FdsMessageBox.Show(Resources.DeleteFormulaSuccess);
				}
				IsProgressVisible = false;

				// build setup map
				HashSet<string> deletedMap = new HashSet<string>();
				foreach (string name in fdvm.DeletedFormulas)
				{
					deletedMap.Add(name);
				}

				// remove all the formulas deleted
				for (int i = 0; i < _allFormulas.Count; i++)
				{
					// Matching is by Name alone, across every library held in _allFormulas.
					if (deletedMap.Contains(_allFormulas[i].Name))
					{
						_allFormulas[i].Dispose();
						// RemoveAt(i--) steps back so the element that shifts into slot i is
						// checked next.
						_allFormulas.RemoveAt(i--);
					}
				}

				// Cached because SetupLists rebuilds the category collections, so Categories must
				// be reassigned by reselecting the library.
				string oldLibrary = SelectedLibrary; // cache selected stuff
				string oldCat = SelectedCategory;

				// SelectedLibrary is normally non-null here, so SetupLists only rebuilds the lists
				// and selects nothing.
				SetupLists();

				// re select old stuff
				bool hasFoundLibrary = false;
				foreach (string library in Libraries)
				{
					if (oldLibrary == library)
					{
						// Reassigning reruns FilterByLibrary, which points Categories at the
						// rebuilt list and resets the selection to "All".
						SelectedLibrary = library;
						hasFoundLibrary = true;
						break;
					}
				}
				// If the deletes removed the whole library it no longer appears, and the first
				// remaining library is selected instead.
				if (!hasFoundLibrary)
				{
					SelectedLibrary = Libraries.Count > 0 ? Libraries[0] : null;
					if (Libraries.Count == 0)
					{
						// With no libraries left, the category list is emptied and the selection
						// cleared.
						Categories = new ObservableCollection<string>();
						SelectedCategory = null;
					}
					return;
				}

				// Restores the old category if it survived; otherwise the selection stays on
				// "All".
				foreach (string cat in Categories)
				{
					if (oldCat == cat)
					{
						SelectedCategory = cat;
						break;
					}
				}
			}
			catch (Exception ex)
			{
				IsProgressVisible = false;
				TPLogger.Error(ex);
			}
		}

		/// <summary>
		/// Launches the delete formulas oa page.
		/// </summary>
		private static void LaunchDeleteFormulasOaPage()
		{
			BelreVo.Utilities.Atlas.OnlineAssistantHelper.LaunchOnlineAssistant(16262);
		}
	}
}
