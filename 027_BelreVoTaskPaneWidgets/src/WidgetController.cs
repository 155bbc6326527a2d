/*
 * Hosts the insert task-pane widgets outside Office. It points the shared Office globals at a fake
 * application tied to the given window, builds one view model per widget plus a shared options
 * view model and state, and lets an InsertController coordinate them. Static settings that are
 * replaced during construction are saved and put back in Dispose. Initialization is asynchronous:
 * the widgets are shown only when the controller's Initialized event fires. After that, callers
 * drive the filters and contents through the Set and Get methods and read results with GetOutput
 * whenever OutputChanged is raised.
 */
using System;
using System.Collections.Generic;
using System.Windows.Interop;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Excel;
using BelreVo.TaskPane.Panes.Insert;
using BelreVo.TaskPane.Panes.Insert.ViewModels;
using BelreVo.TaskPane.Widgets.Controls;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;

namespace BelreVo.TaskPane.Widgets
{
    public class WidgetController : IDisposable
    {
        #region Static Methods
        private static void WriteMessage(string message)
        {
            Utilities.WriteMessage(message);
        }
        #endregion
        #region Constructors
        public WidgetController(
            System.Windows.Window window,
            IdentifierList identifierList,
            FormulaList formulaList,
            FormulaArguments formulaArguments,
            FormulaWorkspace formulaWorkspace,
            FormulaInformation formulaInformation,
            Options options
            )
        {
            MainThread.Init();
            Window = window;

            // The current globals are saved before InitializeFakeOfficeApplication replaces them,
            // so that Dispose can restore them.
            _previousOfficeApplication = Globals.OfficeApplication;
            _previousOfficeAppInfo = Globals.OfficeAppInfo;
            // The helper exposes the window's native handle; the fake Office application is
            // created with that handle and the app name.
            var windowInteropHelper = new WindowInteropHelper(Window);
            Globals.InitializeFakeOfficeApplication(windowInteropHelper.Handle, options.AppName);

            IdentifierList = identifierList;
            FormulaList = formulaList;
            FormulaArguments = formulaArguments;
            FormulaWorkspace = formulaWorkspace;
            FormulaInformation = formulaInformation;

            _options = options;

            // This must exist before SetMode on the next line, which writes FormulaMode into it.
            _optionsViewModel = new ExcelEditOptionsViewModel(new OptionsViewModel.Parameters 
            {
                IsCellReferencingEnabled = options.IsExcelInteractionEnabled,
                IsRealTimeEnabledForFqlMode = options.IsRealTimeLibraryAlwaysEnabled,
                IsPrefixAndSuffixHiddenInSimpleModes = options.IsPrefixAndSuffixHiddenInSimpleModes
            });
            SetMode(options.StartMode);
            // The output orientation is fixed to vertical here and is not taken from Options.
            _optionsViewModel.Orientation = OutputFormula.OrientationType.Vertical;

            LocalDateFormatConverter.IsLocalDateFormatShown = options.IsLocalDateFormatShownForDateArguments;
            // FormulaFactory settings are static and therefore shared by everything in the
            // process; the previous values are kept so Dispose can restore them.
            _previousExternalArguments = FormulaFactory.ExternalArguments;
            _previousMergeDates = FormulaFactory.IsMergeDatesEnabled;
            FormulaFactory.ExternalArguments = options.ExternalArguments;
            FormulaFactory.IsMergeDatesEnabled = options.IsMergeDatesEnabled;

            // initial state
            InsertState state = new InsertState(null);

            // view models
            IdentifierListViewModel identifierListViewModel = new IdentifierListViewModel(_optionsViewModel);
            // The public display-mode enum is translated to the view model's own type by
            // ConvertDisplayMode.
            FormulaListViewModel formulaListViewModel = new FormulaListViewModel(_optionsViewModel, ConvertDisplayMode(options.FormulaListDisplayStartMode));
            formulaListViewModel.IsUseCustomFormulaDefinitionEnabled = options.IsUseCustomFormulaDefinitionEnabled;
            // Only ever switches multi-selection on. When the option is false, the view model
            // keeps its own default.
            if (options.IsMultiDataItemSelectionAllowed)
            {
                formulaListViewModel.IsMultiDataItemSelectionEnabled = true;
            }

            FormulaArgumentsViewModel formulaArgumentsViewModel = new FormulaArgumentsViewModel();
            FormulaInformationViewModel formulaInformationViewModel = new FormulaInformationViewModel();

            FormulaWorkspaceViewModel formulaWorkspaceViewModel = new FormulaWorkspaceViewModel(_optionsViewModel, state);
            // Re-raised with this controller as the sender. The null check happens at raise time,
            // so handlers attached after construction are still called.
            formulaArgumentsViewModel.ArgumentsLoaded += (o, e) =>
            {
                if (FormulaArgumentsLoaded != null)
                {
                    FormulaArgumentsLoaded(this, EventArgs.Empty);
                }
            };
            formulaWorkspaceViewModel.ShowQuickReportSaveOptions = options.ShowQuickReportSaveOptions;
            // Passed through as-is, so a null delegate on Options reaches the workspace view model
            // unchanged.
            formulaWorkspaceViewModel.GetExternalArgumentsMap = options.GetExternalArgsMap;
            formulaWorkspaceViewModel.ShouldRetainCustomFormulaDefinitionOnSave = options.IsRetainCustomFormulaDefinitionOnSaveEnabled;
            formulaWorkspaceViewModel.CustomFormulaWarningMessage = options.CustomFormulaWarningMessage;
            formulaWorkspaceViewModel.PoundArgumentsWarningMessage = options.PoundArgumentWarningMessage;
            formulaWorkspaceViewModel.IsSavingCustomFqlCodesDisabled = options.IsSavingCustomFqlCodesDisabled;

            // bind view models
            identifierList.ViewModel = identifierListViewModel;
            // These assignments must come before the SetBelreVoRecommended and SetFavorites calls
            // below, because both read FormulaList.ViewModel.
            formulaList.ViewModel = formulaListViewModel;
            formulaArguments.ViewModel = formulaArgumentsViewModel;
            formulaInformation.ViewModel = formulaInformationViewModel;
            formulaWorkspace.ViewModel = formulaWorkspaceViewModel;

            // Set initial options
            SetBelreVoRecommended(options.StartBelreVoRecommended);
            // With the default Options, StartFavorites is None, which routes to ClearFavorites.
            SetFavorites(options.StartFavorites);

            // event handler interactions
            _viewModelController = new InsertController(
                identifierListViewModel,
                formulaListViewModel,
                formulaArgumentsViewModel,
                formulaInformationViewModel,
                formulaWorkspaceViewModel,
                _optionsViewModel,
                state);

            // Applied in addition to the IsCellReferencingEnabled flag already passed to the
            // options view model.
            if (!options.IsExcelInteractionEnabled)
            {
                _viewModelController.DisableExcelInteraction();
            }

            // Identifier changes and full-output changes both surface as the same argument-less
            // OutputChanged event; subscribers call GetOutput to read the new state.
            _viewModelController.IdentifierListChanged += (o, e) =>
            {
                if (OutputChanged != null)
                {
                    OutputChanged(this, EventArgs.Empty);
                }
            };

            _viewModelController.FullOutputChanged += (o, e) =>
            {
                if (OutputChanged != null)
                {
                    OutputChanged(this, EventArgs.Empty);
                }
            };

            // When IdLookupArgs is set, the identifier type list comes from it; otherwise it comes
            // from IdLookupTypeArgs. All five widgets are then shown, even when e.Initialized is
            // false. IsInitialized is assigned before Initialized is raised, so handlers can read
            // it.
            _viewModelController.Initialized += (o, e) =>
            {
                if (identifierListViewModel.IdLookupArgs != null)
                {
                    IdentifierList.Control.SetTypes(identifierListViewModel.IdLookupArgs);
                }
                else
                {
                    IdentifierList.Control.SetTypes(identifierListViewModel.IdLookupTypeArgs);
                }

                IdentifierList.Show();
                FormulaList.Show();
                FormulaArguments.Show();
                FormulaInformation.Show();
                FormulaWorkspace.Show();

                IsInitialized = e.Initialized;
                if (Initialized != null)
                {
                    Initialized(this, new InitializationEventArgs(e.Initialized));
                }
            };

            _viewModelController.InsertRequested += (o, e) =>
            {
                if (InsertRequested != null)
                {
                    InsertRequested(this, EventArgs.Empty);
                }
            };

            // Started last, so every handler above is attached before initialization can complete.
            _viewModelController.InitializeAsync(true);
        }
        #endregion
        #region Properties
        private System.Windows.Window Window { get; set; }
        private IdentifierList IdentifierList { get; set; }
        private FormulaList FormulaList { get; set; }
        private FormulaArguments FormulaArguments { get; set; }
        private FormulaWorkspace FormulaWorkspace { get; set; }
        private FormulaInformation FormulaInformation { get; set; }

        public event EventHandler<InitializationEventArgs> Initialized;

        /// <summary>
        /// Return whether the insert controller has finished initializing or not.
        /// </summary>
        public bool IsInitialized { get; private set; }
        #endregion

        #region Methods
        // Load the mode given.
        public void SetMode(Mode mode)
        {
            // Only Fql and Screening are mapped; any other value leaves the current mode
            // unchanged.
            switch (mode)
            {
                case Mode.Fql:
                    _optionsViewModel.FormulaMode = ModeType.Fql;
                    break;

                case Mode.Screening:
                    _optionsViewModel.FormulaMode = ModeType.Screening;
                    break;
            }
        }

        public void SetBelreVoRecommended(bool belrevoRecommended)
        {
            FormulaList.ViewModel.Filter.BelrevoRecommended = belrevoRecommended;
        }

        public void SetFavorites(Favorites favorites)
        {
            // Personal or Client sets that one flag to true and does not touch the other. Every
            // other value, including None, clears the favorites.
            switch (favorites) 
            {
                case Favorites.Personal:
                    FormulaList.ViewModel.Filter.PersonalFavorite = true;
                    break;

                case Favorites.Client:
                    FormulaList.ViewModel.Filter.ClientFavorite = true;
                    break;

                default:
                    FormulaList.ViewModel.Filter.ClearFavorites();
                    break;
            }
        }

        public void SetFormulaListDisplayMode(FormulaListDisplayMode formulaListDisplayMode)
        {
            FormulaList.ViewModel.SelectDisplay(ConvertDisplayMode(formulaListDisplayMode));
        }

        public void SetIdentifiers(List<string> identifiers)
        {
            // Clearing comes first, so an empty list removes every identifier. The list itself
            // must not be null.
            IdentifierList.ViewModel.ClearIdentifiers();
            foreach (string item in identifiers)
            {
                IdentifierList.ViewModel.AddIdentifier(item);
            }
        }

        public void SetFormula(string formula)
        {
            // Resets the workspace to a single formula, while SetFormulas below resets it to a
            // list.
            FormulaWorkspace.ViewModel.Reset(formula);
        }

        public void SetFormulas(List<string> formulas)
        {
            FormulaWorkspace.ViewModel.Reset(formulas);
        }

        public void AddRecentlyUsedFormula(string name)
        {
            FormulaList.ViewModel.AddRecentFormula(name);
        }

        public Mode GetMode()
        {
            // Reverse of SetMode. Any FormulaMode other than Fql or Screening throws
            // ApplicationException.
            switch (_optionsViewModel.FormulaMode)
            {
                case ModeType.Fql:
                    return Mode.Fql;

                case ModeType.Screening:
                    return Mode.Screening;

                default:
                    throw new ApplicationException("Unsupported mode, unable to return mode type");
            }
        }

        public bool GetBelreVoRecommended()
        {
            return FormulaList.ViewModel.Filter.BelrevoRecommended;
        }

        public Favorites GetFavorites()
        {
            // Personal is checked first, so if both flags are set the result is Personal.
            if (FormulaList.ViewModel.Filter.PersonalFavorite)
            {
                return Favorites.Personal;
            }
            
            if (FormulaList.ViewModel.Filter.ClientFavorite)
            {
                return Favorites.Client;
            }

            return Favorites.None;
        }

        public FormulaListDisplayMode GetFormulaListDisplayMode()
        {
            return ConvertDisplayMode(FormulaList.ViewModel.GetSelectedDisplay());
        }

        public event EventHandler OutputChanged;

        /// <summary>
        /// Builds a fresh Output on each call. Formulas come from the mode's Excel output areas,
        /// FQL codes are matched to each area by text, and the identifiers are always appended,
        /// whether or not the output is valid.
        /// </summary>
        public Output GetOutput()
        {
            Output output = new Output();

            string error = "";
            // The reason text in error is not used; only the boolean decides validity.
            if (_optionsViewModel.Mode.CanOutput(IdentifierList.ViewModel, FormulaWorkspace.ViewModel, out error))
            {
                output.IsValid = true;

                // The cast requires the current mode to implement IExcelOutputGenerator.
                foreach(IExcelOutputArea excelArea in ((IExcelOutputGenerator)_optionsViewModel.Mode).GenerateExcelOutput(IdentifierList.ViewModel, FormulaWorkspace.ViewModel, _optionsViewModel))
                {
                    // Only the first element of each area's contents is read, and it is cast to
                    // string.
                    string fullOutput = (string)excelArea.Contents[0];

                    // Empty areas are skipped, so Formulas can have fewer entries than there are
                    // output areas.
                    if (string.IsNullOrEmpty(fullOutput))
                    {
                        continue;
                    }

                    Output.Formula formula = new Output.Formula
                    {
                        FullOutput = fullOutput
                    };

                    // Every Formula gets the same custom name and description from the workspace.
                    formula.CustomFormulaName = FormulaWorkspace.ViewModel.CustomFormulaName;
                    formula.CustomFormulaDescription = FormulaWorkspace.ViewModel.CustomFormulaDescription;

                    foreach (FqlCodeBlock code in FormulaWorkspace.ViewModel.CodeList)
                    {
                        // A code block is kept only if it is FQL and its FullText occurs in this
                        // area's text. For example, an area whose text contains the texts of codes
                        // A and B but not C yields two FqlCode entries. A code whose text occurs
                        // in several areas is listed under each of them.
                        if (!code.IsFqlCode || 
                            !fullOutput.Contains(code.FullText))
                        {
                            continue;
                        }

                        Output.FqlCode fqlCode = new Output.FqlCode
                        {
                            Name = code.Name,
                            Output = code.FullText
                        };

                        // Description, format, relative type and arguments are filled in only for
                        // formulas already in the cache; otherwise the FqlCode carries just Name
                        // and Output.
                        if (FormulaFactory.IsFormulaInCache(fqlCode.Name, _optionsViewModel.Mode.IsScreening)) 
                        {
                            var data = FormulaFactory.GetFormula(fqlCode.Name, _optionsViewModel.Mode.IsScreening, false);
                            if (data != null)
                            {
                                fqlCode.Description = data.Description;
                                fqlCode.ExcelFormat = data.ExcelFormat;
                                fqlCode.RelativeType = data.RelativeType;
                            }

                            List<ArgumentInstanceViewModel> arguments = new List<ArgumentInstanceViewModel>();
                            List<ArgumentInstanceViewModel> displayArguments = new List<ArgumentInstanceViewModel>();
                            // Both lists are filled by reference; when the call returns false,
                            // Arguments and DisplayArguments stay empty.
                            if (FormulaWorkspace.ViewModel.GetArguments(code.FullText, ref arguments, ref displayArguments))
                            {
                                foreach (var arg in arguments)
                                {
                                    fqlCode.Arguments.Add(new Output.Argument
                                    {
                                        Label = arg.Definition.Label,
                                        DisplayValue = arg.CurrentValue,
                                        OutputValue = arg.CurrentOutput,
                                        IsDisabled = !arg.IsEnabled
                                    });
                                }

                                foreach (var arg in displayArguments)
                                {
                                    fqlCode.DisplayArguments.Add(new Output.Argument
                                    {
                                        Label = arg.Definition.Label,
                                        DisplayValue = arg.CurrentValue,
                                        OutputValue = arg.CurrentOutput,
                                        IsDisabled = !arg.IsEnabled
                                    });
                                }
                            }
                        }

                        // Added even when the formula was not found in the cache.
                        formula.FqlCodes.Add(fqlCode);
                    }

                    output.Formulas.Add(formula);
                }
            }
            else
            {
                // An invalid output has no formulas, but the identifier loop below still runs.
                output.IsValid = false;
            }
            
            foreach (IdentifierViewModel id in IdentifierList.ViewModel.Identifiers)
            {
                // When the option is on, this makes one ServiceManager lookup per identifier; when
                // it is off, Type is an empty string.
                string type = _options.IsTypeIncludedWithIdentifiers
                    ? ServiceManager.GetIdentifierType(id.ID)
                    : "";
                output.Identifiers.Add(new Output.Identifier {  Symbol = id.ID, Name = id.Name, Type = type });
            }

            return output;
        }

        #region Convert Methods
        /// <summary>
        /// Maps the public enum to the view model's enum by matching name. Values not listed fall
        /// back to List.
        /// </summary>
        private FormulaListViewModel.DisplayModeType ConvertDisplayMode (FormulaListDisplayMode displayMode)
        {
            switch (displayMode)
            {
                case FormulaListDisplayMode.List:
                    return FormulaListViewModel.DisplayModeType.List;

                case FormulaListDisplayMode.Category:
                    return FormulaListViewModel.DisplayModeType.Category;

                case FormulaListDisplayMode.Source:
                    return FormulaListViewModel.DisplayModeType.Source;

                case FormulaListDisplayMode.Type:
                    return FormulaListViewModel.DisplayModeType.Type;

                case FormulaListDisplayMode.Recent:
                    return FormulaListViewModel.DisplayModeType.Recent;

                default:
                    return FormulaListViewModel.DisplayModeType.List;
            }
        }

        /// <summary>
        /// Inverse of the overload above, so each of the five modes maps back to itself; unlisted
        /// values become List.
        /// </summary>
        private FormulaListDisplayMode ConvertDisplayMode(FormulaListViewModel.DisplayModeType displaymode)
        {
            switch (displaymode)
            {
                case FormulaListViewModel.DisplayModeType.List:
                    return FormulaListDisplayMode.List;

                case FormulaListViewModel.DisplayModeType.Category:
                    return FormulaListDisplayMode.Category;

                case FormulaListViewModel.DisplayModeType.Source:
                    return FormulaListDisplayMode.Source;

                case FormulaListViewModel.DisplayModeType.Type:
                    return FormulaListDisplayMode.Type;

                case FormulaListViewModel.DisplayModeType.Recent:
                    return FormulaListDisplayMode.Recent;

                default:
                    return FormulaListDisplayMode.List;
            }
        }
        #endregion

        public event EventHandler InsertRequested;
        public event EventHandler FormulaArgumentsLoaded;
        #endregion
        #region Enums
        public enum FormulaListDisplayMode
        {
            List,
            Category,
            Source,
            Type,
            Recent
        }

        public enum Mode
        {
            Fql,
            Screening
        }

        /// <summary>
        /// Personal is the first member, so default(Favorites) is Personal, not None; Options
        /// therefore sets StartFavorites to None explicitly.
        /// </summary>
        public enum Favorites
        {
            Personal,
            Client,
            None
        }
        #endregion
        #region Events
        /// <summary>
        /// Carries the flag reported by the InsertController's own Initialized event, which is also
        /// stored in IsInitialized.
        /// </summary>
        public class InitializationEventArgs : EventArgs
        {
            #region Constructors
            public InitializationEventArgs(bool initialized)
            {
                Initialized = initialized;
            }
            #endregion
            #region Properties
            public bool Initialized { get; private set; }
            #endregion
        }
        #endregion

        #region IDisposable Support

        private readonly OptionsViewModel _optionsViewModel;
        private readonly InsertController _viewModelController;
        private readonly Options _options;

        /// <summary>
        /// Values captured at construction, before this controller replaced them; Dispose writes
        /// them back.
        /// </summary>
        private readonly OfficeApplication _previousOfficeApplication;
        private readonly OfficeAppInfo _previousOfficeAppInfo;
        private readonly List<string> _previousExternalArguments;
        private readonly bool _previousMergeDates;

        /// <summary>
        /// Restores the saved Office globals and FormulaFactory settings, then disposes the five
        /// view models bound in the constructor.
        /// </summary>
        public void Dispose()
        {
            Globals.OfficeApplication = _previousOfficeApplication;
            Globals.OfficeAppInfo = _previousOfficeAppInfo;
            FormulaFactory.ExternalArguments = _previousExternalArguments;
            FormulaFactory.IsMergeDatesEnabled = _previousMergeDates;

            IdentifierList.ViewModel.Dispose();
            FormulaList.ViewModel.Dispose();
            FormulaArguments.ViewModel.Dispose();
            FormulaInformation.ViewModel.Dispose();
            FormulaWorkspace.ViewModel.Dispose();
        }

        #endregion
    }
}
