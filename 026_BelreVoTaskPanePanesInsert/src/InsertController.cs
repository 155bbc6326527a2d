/*
 * Coordinates the insert pane by wiring the identifier list, formula list, arguments, information,
 * workspace and options view models to one another and re-raising their changes as its own events.
 * Initialization fetches insert tab info for the current Office application, either inline or on a
 * background worker, and applies it to the view models before raising Initialized. Formula list
 * selection changes pass through a BufferedEventFirer and are then loaded synchronously, through
 * an async factory call, or on a background worker, depending on how many formulas are selected.
 * Workspace selection results are pushed back into the list, arguments and information views, and
 * stale results are dropped whenever the selection has moved on in the meantime.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Threading;
using System.Windows.Forms;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.FuelService.Models;
using static BelreVo.TaskPane.FuelService.Services.InsertTabInfoService;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Insert.ViewModels;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Insert
{
	/// <summary>
	/// Owns no UI itself; every visible change goes through the view models handed to the
	/// constructor, so they must all be non-null before Setup runs.
	/// </summary>
	public class InsertController
	{
		/// <summary>
		/// Backing value for the write-only LoadingFormula property, so that the loading and loaded
		/// events fire only when the value actually changes.
		/// </summary>
		private bool _loadingFormula;

		/// <summary>
		/// Initializes the InsertController.
		/// Loads any necessary server loaded objects from Fuel and latest state settings
		/// </summary>
		/// <param name="forceRefresh">True to force new Insert Tab info even if cached from earlier</param>
		public void Initialize(bool forceRefresh = false)
		{
			// Returns early once initialized, so forceRefresh has no effect after a successful
			// initialization.
			if (IsInitialized)
				return;

			var args = new InsertTabInfoArgsBase(Globals.OfficeAppInfo.Name);
			var info = ServiceManager.GetInsertTabInfo(args, forceRefresh);

			// Runs on the calling thread, so that thread blocks for the whole service call.
			InitializationCompleteWork(info);
		}

		public void InitializeAsync(bool forceRefresh = false)
		{
			if (IsInitialized)
				return;

			// The service call runs in DoWork and the result is applied in RunWorkerCompleted, so
			// the view models are updated from the completion handler rather than from DoWork.
			var worker = new ContextCheckingBackgroundWorker();
			worker.DoWork += delegate(object o, DoWorkEventArgs e)
			                 {
				                 var args = new InsertTabInfoArgsBase(Globals.OfficeAppInfo.Name);
				                 e.Result = ServiceManager.GetInsertTabInfo(args, forceRefresh);
			                 };
			worker.RunWorkerCompleted += delegate(object o, RunWorkerCompletedEventArgs e)
			                             {
				                             // A service failure or a result of the wrong type is
				                             // rethrown from the completion handler, so
				                             // InitializationCompleteWork never runs and
				                             // Initialized is not raised on these paths.
				                             if (e.Error != null)
					                             throw new ApplicationException("Insert Tab info service error", e.Error);

				                             var info = e.Result as InsertTabInfo;
				                             if (info == null)
					                             throw new ApplicationException("InsertTabInfo result is null");

				                             Thread.CurrentThread.CurrentCulture = CultureInfo.CurrentCulture;

				                             InitializationCompleteWork(info);
			                             };
			worker.RunWorkerAsync();
		}

		public bool IsInitialized { get; set; }

		public class InitializationEventArgs : EventArgs
		{
			public bool Initialized { get; set; }

			public InitializationEventArgs(bool initialized)
			{
				Initialized = initialized;
			}
		}

		public event EventHandler<InitializationEventArgs> Initialized;

		public class OutputEventArgs : EventArgs
		{
			public string Output { get; set; }

			public OutputEventArgs(string output)
			{
				Output = output;
			}
		}

		public event EventHandler FqlOutputChanged;
		public event EventHandler FullOutputChanged;
		public event EventHandler IdentifierListChanged;
		public event EventHandler FormulaLoading;
		public event EventHandler FormulaLoaded;
		public event EventHandler FormulaSelectionChanged;

		/// <summary>
		/// Reads through to the workspace each time, so it always reflects the workspace's current
		/// selection rather than the formula list's.
		/// </summary>
		public FormulaInstanceSelection CurrentFormulas
		{
			get
			{
				return FormulaWorkspaceViewModel.CurrentFormulas;
			}
		}

		public event EventHandler InsertRequested;
		public event EventHandler ReferenceValueChanged;

		/// <summary>
		/// Clears FormulaSelectionAsync while flushing so a buffered single selection is loaded
		/// synchronously through CreateFormula, which means the workspace is up to date when this
		/// returns; the previous async setting is restored afterwards.
		/// </summary>
		public void FlushPendingFormulaSelectionEvents()
		{
			var prevAsync = FormulaSelectionAsync;
			FormulaSelectionAsync = false;
			BufferedFormulaSelected.FlushEvent();
			FormulaSelectionAsync = prevAsync;
		}

		/// <summary>
		/// Disable and Enable toggle the same two flags on the identifier list and the formula list
		/// together.
		/// </summary>
		public void DisableExcelInteraction()
		{
			IdentifierListViewModel.CanSendToExcel = false;
			FormulaListViewModel.IsSdmEnabled = false;
		}

		public void EnableExcelInteraction()
		{
			IdentifierListViewModel.CanSendToExcel = true;
			FormulaListViewModel.IsSdmEnabled = true;
		}

		/// <summary>
		/// Only allow instances where we have RTP codes.  (used in Office Intellisense PreValidation)
		/// </summary>
		public bool OnlyAllowRtpCodes { get; set; }

		/// <summary>
		/// Setup subscribes to the view models' events, so every property must be assigned before
		/// it is called.
		/// </summary>
		public InsertController(IdentifierListViewModel identifierListViewModel,
		                        FormulaListViewModel formulaListViewModel,
		                        FormulaArgumentsViewModel formulaArgumentsViewModel,
		                        FormulaInformationViewModel formulaInformationViewModel,
		                        FormulaWorkspaceViewModel formulaWorkspaceViewModel,
		                        OptionsViewModel options,
		                        InsertState insertState)
		{
			IdentifierListViewModel = identifierListViewModel;
			FormulaListViewModel = formulaListViewModel;
			FormulaArgumentsViewModel = formulaArgumentsViewModel;
			FormulaInformationViewModel = formulaInformationViewModel;
			FormulaWorkspaceViewModel = formulaWorkspaceViewModel;
			Options = options;
			InsertState = insertState;
			Setup();
		}

		private IdentifierListViewModel IdentifierListViewModel { get; set; }
		private FormulaListViewModel FormulaListViewModel { get; set; }
		private FormulaArgumentsViewModel FormulaArgumentsViewModel { get; set; }
		private FormulaInformationViewModel FormulaInformationViewModel { get; set; }
		private FormulaWorkspaceViewModel FormulaWorkspaceViewModel { get; set; }
		private OptionsViewModel Options { get; set; }
		private InsertState InsertState { get; set; }

		private void Setup()
		{
			// The two IdentifiersChanged handlers run in subscription order, so the workspace
			// identifier is updated before IdentifierListChanged reaches listeners.
			IdentifierListViewModel.IdentifiersChanged += delegate { UpdateIdentifierInFormulaWorkspace(); };
			IdentifierListViewModel.IdentifiersChanged += delegate
			                                              {
				                                              if (IdentifierListChanged != null)
					                                              IdentifierListChanged(this, EventArgs.Empty);
			                                              };
			IdentifierListViewModel.ApwReferenceChanged += (o, e) => HandleApwReferenceChange(e);

			// List selection changes are not handled directly; they are handed to the buffered
			// firer created further down, which calls OnFormulaSelectionChanged after the buffer
			// time.
			FormulaListViewModel.FormulaSelectionChanged += BufferedOnFormulaSelected;
			FormulaListViewModel.SearchStarted += delegate { FormulaWorkspaceViewModel.ChangeSelectedFormulaToPlaceholder(); };
			FormulaListViewModel.FormulaInsert += delegate { FormulaInsertRequest(); };
			FormulaListViewModel.UseCustomFormulaDefinition += UseCustomFormulaDefinition;

			// The workspace's loading events drive LoadingFormula, which clears the argument and
			// information views when loading starts.
			FormulaWorkspaceViewModel.FormulaLoading += delegate { LoadingFormula = true; };
			FormulaWorkspaceViewModel.FormulaLoadingCanceled += delegate { LoadingFormula = false; };
			// InsertState is assigned before ResetToPlaceholder so the placeholder is built with
			// the shared state.
			FormulaWorkspaceViewModel.InsertState = InsertState;
			FormulaWorkspaceViewModel.ResetToPlaceholder();
			FormulaWorkspaceViewModel.FormulaSelected += delegate(object o, FormulaInstanceSelectionEventArgs e)
			                                             {

				                                             // LoadingFormula is cleared before the selection is
				                                             // applied, so FormulaLoaded is raised before the
				                                             // list and side panels are updated.
				                                             LoadingFormula = false;
				                                             OnFormulaPieceSelected(o, e);

				                                             if (FormulaSelectionChanged != null)
																 FormulaSelectionChanged(this, EventArgs.Empty);

			                                             };
			// A cleared workspace selection empties both side panels and deselects the list so
			// that none of them keeps showing a formula the workspace no longer holds.
			FormulaWorkspaceViewModel.SelectionCleared += delegate
			                                              {
				                                              LoadingFormula = false;
				                                              FormulaArgumentsViewModel.ClearFormula();
				                                              FormulaInformationViewModel.ClearFormula();
				                                              FormulaListViewModel.DeselectAllFormulas();
				                                              if (FormulaSelectionChanged != null)
					                                              FormulaSelectionChanged(this, EventArgs.Empty);
			                                              };
			FormulaWorkspaceViewModel.FormulaOutputChanged += delegate
			                                                  {
				                                                  if (FqlOutputChanged != null)
					                                                  FqlOutputChanged(this, EventArgs.Empty);
			                                                  };
			FormulaWorkspaceViewModel.FullOutputChanged += delegate
			                                               {
				                                               if (FullOutputChanged != null)
					                                               FullOutputChanged(this, EventArgs.Empty);
			                                               };

			// Starts in async mode; only FlushPendingFormulaSelectionEvents switches this off, and
			// only for the length of a flush.
			FormulaSelectionAsync = true;
			var bufferTime = ReadOnlySettings.InsertPaneBufferTimeInMilliseconds;
			// The buffer time comes from ReadOnlySettings, so rapid selection changes within that
			// window are coalesced by the firer before OnFormulaSelectionChanged runs.
			BufferedFormulaSelected = new BufferedEventFirer(OnFormulaSelectionChanged, bufferTime);
			FormulaArgumentsViewModel.FunctionSelected += delegate(object o, FormulaArgumentsViewModel.ArgumentInstanceEventArgs e)
			                                              {
				                                              FormulaWorkspaceViewModel.SelectArgumentFunction(e.ArgumentInstanceViewModel);
			                                              };
			FormulaArgumentsViewModel.VariableArgFunctionSelected +=
				delegate(object o, FormulaArgumentsViewModel.ArgumentInstanceValueEventArgs e)
				{
					FormulaWorkspaceViewModel.SelectVariableArgFunction(e.ArgumentInstanceViewModel, e.Value);
				};
			FormulaArgumentsViewModel.ApwReferenceChanged += (o, e) => HandleApwReferenceChange(e);

			// Changes to either DataNA setting or to any option refresh the workspace options.
			SidebarSettings.DataNA.SettingChanged += delegate { RefreshWorkspaceOptions(); };
			SidebarSettings.DataNACustomString.SettingChanged += delegate { RefreshWorkspaceOptions(); };
			Options.OptionChanged += delegate { RefreshWorkspaceOptions(); };
			// A mode change updates the identifier list, refreshes options and then resets the
			// workspace to the placeholder, discarding any formula built for the old mode.
			Options.ModeChanged += delegate
			                       {
				                       IdentifierListViewModel.UpdateMode();
				                       RefreshWorkspaceOptions();
				                       FormulaWorkspaceViewModel.ResetToPlaceholder();
			                       };
		}

		private void UseCustomFormulaDefinition(object sender, UseCustomFormulaDefinitionEventArgs e)
		{
			try
			{
				// An empty or whitespace-only definition is logged and ignored, leaving the
				// workspace untouched.
				if (string.IsNullOrWhiteSpace(e.Definition))
				{
					TPLogger.Error("Cannot use empty custom formula definition", null);
					return;
				}
				// The definition replaces the selection first; the name and description are set
				// only if that call does not throw.
				FormulaWorkspaceViewModel.ReplaceSelectionWith(e.Definition);
				FormulaWorkspaceViewModel.CustomFormulaName = e.Name;
				FormulaWorkspaceViewModel.CustomFormulaDescription = e.Description;
			}
			catch (Exception exception)
			{
				TPLogger.Error(exception);
			}
		}

		/// <summary>
		/// After loading the insert tab info from FUEL, call this function to set up the state and lists
		/// </summary>
		/// <param name="info"></param>
		private void InitializationCompleteWork(InsertTabInfo info)
		{
			try
			{
				// Applies the info to static and view model state in sequence; if any step throws,
				// the steps already done stay applied but IsInitialized is left false.
				ScreeningMode.PercentCodes = info.ScreeningPercentCodes;
				if (info.PrepopulateInvalidFqlCodes != null)
				{
					// Each code is registered with both values of the last flag, so one invalid
					// code results in two PrepopulateValidity calls, both marked invalid.
					foreach (var fqlCode in info.PrepopulateInvalidFqlCodes)
					{
						FormulaFactory.PrepopulateValidity(fqlCode, false, true);
						FormulaFactory.PrepopulateValidity(fqlCode, false, false);
					}
				}
				if (info.PrepopulateValidFqlCodes != null)
				{
					foreach (var fqlCode in info.PrepopulateValidFqlCodes)
					{
						FormulaFactory.PrepopulateValidity(fqlCode, true, true);
						FormulaFactory.PrepopulateValidity(fqlCode, true, false);
					}
				}
				FormulaWorkspaceViewModel.SetWrapperCategories(info.WrapperCategories, info.ScreeningWrapperCategories);
				FormulaWorkspaceViewModel.SkipOnEditCodes = info.SkipOnEditCodes;
				FormulaWorkspaceViewModel.FqlSupportsCustomFormulas = info.FqlSupportsCustomFormulas;
				FormulaWorkspaceViewModel.FormulaBuilderSyvarelUrl = info.FormulaBuilderSyvarelUrl;
				// Runs after the workspace settings above are assigned, so the refreshed options
				// see them.
				RefreshWorkspaceOptions();
				IdentifierListViewModel.QuickPortfolioSyvarel = info.QuickPortfolioSyvarel;
				IdentifierListViewModel.HideQuickPortfolio = info.HideQuickPortfolio;
				IdentifierListViewModel.SaveAsPortfolioUrl = info.SaveAsPortfolioUrl201610;
				// IdLookupArgs takes precedence; IdLookupTypeArgs is used only when IdLookupArgs
				// is null and the type string is non-empty.
				if (info.IdLookupArgs != null)
				{
					IdentifierListViewModel.IdLookupArgs = info.IdLookupArgs;
				}
				else if (!String.IsNullOrEmpty(info.IdLookupTypeArgs))
				{
					IdentifierListViewModel.IdLookupTypeArgs = info.IdLookupTypeArgs;
				}
				if (!string.IsNullOrEmpty(info.CompanyNameCode))
				{
					EqFdsMode.CompanyNameCode = info.CompanyNameCode;
				}
				// Both flags are set only when the info asks for it and Globals.ConnectedToOffice
				// is true; otherwise they keep their current values.
				if (info.RtpOnlyInOffice && Globals.ConnectedToOffice)
				{
					OnlyAllowRtpCodes = true;
					FormulaListViewModel.OnlyAllowRtpCodes = true;
				}

				// The source list must be set before DoSearch so the first search runs against the
				// server-provided list.
				FormulaListViewModel.SetSourceList(info.SourceList);
				FormulaListViewModel.DoSearch();

				// IsInitialized is set before Initialized is raised, so handlers that check it see
				// true.
				IsInitialized = true;
				if (Initialized != null)
					Initialized(this, new InitializationEventArgs(true));
			}
			catch (Exception exception)
			{
				// Listeners receive false on failure, and a later Initialize call will try again
				// because IsInitialized stays false.
				IsInitialized = false;
				TPLogger.Error("Error initializing Insert controller", exception);
				if (Initialized != null)
					Initialized(this, new InitializationEventArgs(false));
			}
		}

		private void UpdateIdentifierInFormulaWorkspace()
		{
			try
			{
				// Only the first identifier is passed to the workspace; with an empty list the
				// workspace gets an empty string.
				var identifier = string.Empty;
				if (IdentifierListViewModel.Identifiers.Count > 0)
				{
					identifier = IdentifierListViewModel.Identifiers[0].Output;
				}

				FormulaWorkspaceViewModel.Identifier = identifier;
				RefreshWorkspaceOptions();
			}
			catch (Exception exception)
			{
				TPLogger.Error(exception);
			}
		}

		protected void RefreshWorkspaceOptions()
		{
			try
			{
				// Any exception from the refresh is logged rather than propagated, because this is
				// called from many event handlers.
				if (Options != null)
				{
					FormulaWorkspaceViewModel.RefreshOptions();
				}
			}
			catch (Exception exception)
			{
				TPLogger.Error(exception);
			}
		}

		BufferedEventFirer BufferedFormulaSelected { get; set; }

		/// <summary>
		/// Forwards each list selection event to the buffered firer instead of handling it
		/// immediately.
		/// </summary>
		private void BufferedOnFormulaSelected(object sender, EventArgs e)
		{
			BufferedFormulaSelected.FireEvent(sender, e);
		}

		private bool LoadingFormula
		{
			set
			{
				// Setting the same value twice is ignored; for example, SetFormulaToWorkspace sets
				// false in its finally and LoadComplete sets false again, but FormulaLoaded is
				// raised only once.
				if (_loadingFormula == value)
					return;
				_loadingFormula = value;

				if (value)
				{
					// Both side panels are cleared when loading starts so they do not show the
					// previous formula while the new one loads.
					FormulaArgumentsViewModel.ClearFormula();
					FormulaInformationViewModel.ClearFormula();
					if (FormulaLoading != null)
						FormulaLoading(this, EventArgs.Empty);
				}
				else
				{
					if (FormulaLoaded != null)
						FormulaLoaded(this, EventArgs.Empty);
				}
			}
		}

		bool FormulaSelectionAsync { get; set; }

		private void OnFormulaSelectionChanged(object sender, EventArgs e)
		{
			try
			{
				TPLogger.Debug(@"Selected changed:", null);
				foreach (var fd in FormulaListViewModel.CurrentFormulaSelection)
				{
					TPLogger.Debug(fd.Name, null);
				}
				// This combination is only logged; processing continues with the
				// multiple-selection branch.
				if (FormulaWorkspaceViewModel.IsEditingWithinCompoundCode() && FormulaListViewModel.CurrentFormulaSelection.Count > 1)
				{
					TPLogger.Error(@"Multiple formulas selection with compound codes are not allowed!", null);
				}

				// With nothing selected, the workspace is reset only if it holds a single formula
				// that is still listed; a formula absent from the list stays in the workspace.
				if (FormulaListViewModel.CurrentFormulaSelection.Count == 0)
				{
					if (CurrentFormulas.IsSingleFormula &&
					    FormulaListViewModel.IsFormulaListed(CurrentFormulas.GetFormula(0).Definition.Name))
					{
						FormulaWorkspaceViewModel.ChangeSelectedFormulaToPlaceholder();
					}
				}
				else
					if (FormulaListViewModel.CurrentFormulaSelection.Count > 1)
				{
					// Skips reloading when the selection already matches the workspace; for
					// example, selected A and B with workspace A and B gives two names for two
					// formulas, all present, so it returns, while selected A, B and C against A
					// and B gives 3 against 2 and reloads.
					var functionNames = new HashSet<string>();
					foreach (var item in FormulaListViewModel.CurrentFormulaSelection)
						functionNames.Add(item.Name);

					if (functionNames.Count == CurrentFormulas.Count)
					{
						var noChange = true;
						foreach (var fi in CurrentFormulas)
							if (!functionNames.Contains(fi.Definition.Name))
								noChange = false;
						if (noChange)
							return;
					}
					// No idea why we do this on another thread, especially since it has to switch back to the original thread to update the UI.
					// But its really annoying when TaskPaneContextExceptions get thrown from a thread that isn't supposed to have access to the task pane,
					// so I switched this to be a ContextCheckingBackgroundWorker
					var worker = new ContextCheckingBackgroundWorker();

					worker.DoWork += delegate(object workSender, DoWorkEventArgs workArgs)
					                 {
						                 // The selection is copied before loading so the loop
						                 // iterates a fixed list even if the selection changes
						                 // during Load.
						                 var selectionCopy = new List<FormulaDefinitionViewModel>();
						                 // first, we need to lock in the selection since it can change when we are in LoadFormula
						                 foreach (var definition in FormulaListViewModel.CurrentFormulaSelection)
						                 {
							                 selectionCopy.Add(definition);
						                 }
						                 // loading, contacting server, checking parameters, etc
						                 foreach (var fi in selectionCopy)
						                 {
							                 fi.Load();
						                 }
						                 workArgs.Result = selectionCopy;
					                 };
					worker.RunWorkerCompleted += delegate(object deletgateSender, RunWorkerCompletedEventArgs eventArgs)
					                             {
						                             try
						                             {
							                             if (eventArgs.Error != null) throw eventArgs.Error;

							                             // The result is the copied list from DoWork;
							                             // anything else is treated as a failure and logged
							                             // below.
							                             var loadedFormulas = eventArgs.Result as List<FormulaDefinitionViewModel>;
							                             if (loadedFormulas == null)
								                             throw new ApplicationException("No formula definitions loaded.");

							                             // Stale results are discarded: the loaded list must
							                             // match the current selection in count and, index by
							                             // index, in the same view model instances.
							                             if (loadedFormulas.Count != FormulaListViewModel.CurrentFormulaSelection.Count)
								                             return;
							                             for (var i = 0; i < loadedFormulas.Count; i++)
							                             {
								                             if (loadedFormulas[i] != FormulaListViewModel.CurrentFormulaSelection.GetFormula(i))
									                             return;
							                             }
							                             var formulaInstanceViewModels = new List<FormulaInstanceViewModel>();
							                             foreach (var loadedFormula in loadedFormulas)
							                             {
								                             // Each definition becomes an instance with the
								                             // current mode, the shared argument value cache and
								                             // the current search string.
								                             var fi = FormulaInstanceFactory.CreateFormula(loadedFormula, Options.Mode, InsertState.ArgumentValueCache, FormulaListViewModel.SearchString);
								                             formulaInstanceViewModels.Add(fi);
							                             }

							                             SetFormulaToWorkspace(formulaInstanceViewModels);
							                             LoadComplete();
						                             }
						                             catch (Exception exception)
						                             {
							                             TPLogger.Error("Error loading multiple data item formulas.", exception);
							                             LoadComplete();
						                             }
					                             };
					// Shows the wait cursor and marks loading before the worker starts;
					// LoadComplete in the completion handler undoes both.
					Cursor.Current = Cursors.WaitCursor;
					LoadingFormula = true; // this will turn off once we ReplaceEverythingWith
					worker.RunWorkerAsync();
				}
				else
					if (FormulaListViewModel.CurrentFormulaSelection.IsSingleSelection)
				{
					var selectedFormula = FormulaListViewModel.CurrentFormulaSelection.GetSingleSelection();

					// A null single selection or a workspace already holding the same formula by
					// name leaves the workspace unchanged.
					if (selectedFormula == null)
						return;

					// Check that formula isn't already present
					if (CurrentFormulas.IsSingleFormula && CurrentFormulas.GetFormula(0).Definition.Name == selectedFormula.Name)
						return;

					// Normally true; false only during FlushPendingFormulaSelectionEvents, where
					// the synchronous branch below is used.
					if (FormulaSelectionAsync)
					{
						Cursor.Current = Cursors.WaitCursor;
						LoadingFormula = true;
						FormulaInstanceFactory.CreateFormulaAsync(selectedFormula, Options.Mode, InsertState.ArgumentValueCache, FormulaListViewModel.SearchString, delegate(FormulaInstanceViewModel formulaInstanceViewModel)
						                                                      {
							                                                      //Fix for problem where this method does not complete before the call to ResetCursor()
							                                                      //which breaks the expectation that ResetCursor() will only be called when we have 
							                                                      //completed the formula load
																				  if (FormulaListViewModel.CurrentFormulaSelection.Count != 1)
																				  {
																				  	return;
																				  }

																				  // The callback ignores its result if the selection
																				  // has since changed to a different count or a
																				  // different formula name, so a slow load cannot
																				  // overwrite a newer choice.
																				  if (FormulaListViewModel.CurrentFormulaSelection.GetFormula(0).Name != formulaInstanceViewModel.Definition.Name)
																				  {
																					  return;
																				  }

																				  // LoadComplete is passed separately as the last
																				  // argument, so the cursor and loading flag are reset
																				  // outside this result callback.
																				  SetFormulaToWorkspace(formulaInstanceViewModel);
																			  }, LoadComplete);
					}
					else
					{
						// Synchronous path: creates, applies and completes in one go, so the
						// workspace holds the formula when the flush returns.
						LoadingFormula = true;
						var formulaInstanceViewModel = FormulaInstanceFactory.CreateFormula(selectedFormula, Options.Mode, InsertState.ArgumentValueCache, FormulaListViewModel.SearchString);
						SetFormulaToWorkspace(formulaInstanceViewModel);
						LoadComplete();
					}
				}
			}
			catch (Exception exception)
			{
				TPLogger.Error(exception);
			}
		}

		private void LoadComplete()
		{
			// Clears the loading flag before restoring the default cursor.
			LoadingFormula = false;
			ResetCursor();
		}

		private static void ResetCursor()
		{
			try
			{
				Cursor.Current = Cursors.Default;
			}
			catch (Exception exception)
			{
				TPLogger.Error(@"Error resetting cursor", exception);
			}
		}

		/// <summary>
		/// The single-instance overload replaces only the selection, while the list overload
		/// replaces the whole workspace; both clear LoadingFormula in finally, even when the
		/// replace throws.
		/// </summary>
		private void SetFormulaToWorkspace(FormulaInstanceViewModel formulaInstanceViewModel)
		{
			try
			{
				FormulaWorkspaceViewModel.ReplaceSelectionWith(formulaInstanceViewModel);
			}
			catch (Exception exception)
			{
				TPLogger.Error(exception);
			}
			finally
			{
				LoadingFormula = false;
			}
		}

		private void SetFormulaToWorkspace(List<FormulaInstanceViewModel> formulaInstanceViewModels)
		{
			try
			{
				FormulaWorkspaceViewModel.ReplaceEverythingWith(formulaInstanceViewModels);
			}
			catch (Exception exception)
			{
				TPLogger.Error(exception);
			}
			finally
			{
				LoadingFormula = false;
			}
		}

		private void OnFormulaPieceSelected(object sender, FormulaInstanceSelectionEventArgs e)
		{
			try
			{
				// If this result is out of date from previous selections, just ignore don't do anything
				if (!CurrentFormulas.CompareSet(e.FormulaInstanceSelection))
				{
					return;
				}
				if (CurrentFormulas.IsSingleFormula)
				{
					// A single workspace formula is mirrored into the list by name as the only
					// selection.
					FormulaListViewModel.SelectOnlyFormula(CurrentFormulas.GetFormula(0).Definition.Name);
				}
				else
				{
					var hasDuplicateFormula = false;
					var allSelectedFormulasAreInListView = true;
					var functionNames = new HashSet<string>();
					// Collects names to detect duplicates and to check that every workspace
					// formula is present in the list.
					foreach (var item in CurrentFormulas)
					{
						if (functionNames.Contains(item.Definition.Name))
							hasDuplicateFormula = true;
						functionNames.Add(item.Definition.Name);

						if (!FormulaListViewModel.IsFormulaListed(item.Definition.Name))
							allSelectedFormulasAreInListView = false;
					}

					// The list mirrors several formulas only for a multi data item workspace with
					// at least two distinct listed names; for example, A, B, A has a duplicate and
					// clears the list selection instead.
					var shouldSelectMultipleFormula = CurrentFormulas.Count > 1
													  && FormulaWorkspaceViewModel.IsMultiDataItem
														  && !hasDuplicateFormula;
					shouldSelectMultipleFormula = shouldSelectMultipleFormula && allSelectedFormulasAreInListView;
					if (shouldSelectMultipleFormula)
					{
						var formulaNames = new List<string>();
						foreach (var item in CurrentFormulas)
							formulaNames.Add(item.Definition.Name);
						FormulaListViewModel.SelectOnlyFormulas(formulaNames);
					}
					else
					{
						FormulaListViewModel.DeselectAllFormulas();
					}
				}
				// An empty workspace clears both side panels; otherwise buffered list selections
				// are flushed before the panels are filled from the current formulas.
				if (CurrentFormulas.Count == 0)
				{
					FormulaArgumentsViewModel.ClearFormula();
					FormulaInformationViewModel.ClearFormula();
				}
				else
				{
					FlushPendingFormulaSelectionEvents();
					FormulaInformationViewModel.SetFormula(CurrentFormulas);
					FormulaArgumentsViewModel.SetFormula(CurrentFormulas);
				}
			}
			catch (Exception exception)
			{
				TPLogger.Error(exception);
			}
		}

		/// <summary>
		/// Fires if the user asks to insert a formula
		/// </summary>
		private void FormulaInsertRequest()
		{
			// Flushes first so a selection still waiting in the buffer is applied to the workspace
			// before the insert is requested.
			FlushPendingFormulaSelectionEvents();

			if (FormulaWorkspaceViewModel != null)
			{
				// No insert is requested while editing inside a compound code.
				if (FormulaWorkspaceViewModel.IsEditingWithinCompoundCode())
				{
					return;
				}
			}

			if (InsertRequested != null)
				InsertRequested(this, EventArgs.Empty);
		}

		/// <summary>
		/// Handles the switching of apw references, if the apw source is Smart Identifiers.
		/// </summary>
		private void HandleApwReferenceChange(ApwReferenceChangedEventArgs eventArgs)
		{
			// Both view models receive the new references before either runs UpdateReferences, and
			// ReferenceValueChanged is raised only after all four calls.
			IdentifierListViewModel.ReplaceReferences(eventArgs.ReferenceUpdateInformation);
			FormulaWorkspaceViewModel.ReplaceReferences(eventArgs.ReferenceUpdateInformation);
			IdentifierListViewModel.UpdateReferences();
			FormulaWorkspaceViewModel.UpdateReferences();

			if(ReferenceValueChanged != null)
				ReferenceValueChanged(this, EventArgs.Empty);
		}
	}
}
