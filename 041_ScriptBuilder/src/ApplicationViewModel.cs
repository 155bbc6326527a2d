/*
 * Binds a script-editing view to a ScriptBuilderModel and an IdentifierStore, exposing model state
 * as bindable properties and user actions as commands. Each undoable action builds a pair of Undo
 * and Redo delegates with a label and pushes them on an undo stack, either directly through
 * AddToUndoStack or through the CommandExecuted event, and UndoRedoLast moves entries between the
 * undo and redo stacks. CreateNewModel builds the model in the constructor and builds a new one on
 * each new script; NewScript then attaches the ShowError and NeedAppHwnd handlers again. Loading
 * and running disable the view model until the model reports DoneLoading or ScriptFinished, and
 * change notices reach other views through the default Messenger.
 */
using BelreVo.Platform.ApplicationInterface;
using BelreVo.Utilities.Atlas;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Messaging;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading.Tasks;

namespace ScriptBuilder
{
    public sealed class ApplicationViewModel : ViewModelBase
    {
        /// <summary>
        /// A message indicating that an 'Instruction' has changed
        /// </summary>
        public class InstructionMessage
        {
            /// <summary>
            /// The message carries no data; receivers act on its type alone, and the public
            /// parameterless constructor lets StatusChanged create it with new.
            /// </summary>
            public InstructionMessage()
            {
                // Constructor needs to be public
            }
        }

        /// <summary>
        /// A message indicating that the 'DisplayTickers' list has changed
        /// </summary>
        public class TickerMessage
        {
            /// <summary>
            /// StatusChanged sends this first, before ComponentMessage and InstructionMessage, and
            /// MvvmLight delivers each Send before the next one starts.
            /// </summary>
            public TickerMessage()
            {
                // Constructor needs to be public
            }
        }

        /// <summary>
        /// A message indicating that a 'Component' has changed
        /// </summary>
        public class ComponentMessage
        {
            /// <summary>
            /// Sent by StatusChanged between TickerMessage and InstructionMessage; like the others
            /// it carries no data.
            /// </summary>
            public ComponentMessage()
            {
                // Constructor needs to be public
            }
        }

        /// <summary>
        /// Sent by ScriptFinished and DoneLoading so that listeners can check again which commands
        /// may execute once a run or a load has ended.
        /// </summary>
        public class InvalidateCommandsMessage
        {
            public InvalidateCommandsMessage()
            {
                // Constructor needs to be public
            }
        }

        /// <summary>
        /// The current model. CreateNewModel replaces it and subscribes this view model to the new
        /// instance's progress, finish, loading, status and title events, so every getter below
        /// reads whichever instance is current.
        /// </summary>
        private ScriptBuilderModel _model;

        /// <summary>
        /// A single store lives as long as the view model; NewScript clears it with ClearAll
        /// instead of replacing it, and each new model receives its LoadTickersFromFile method.
        /// </summary>
        private IdentifierStore _identifierStore;

        /// <summary>
        /// Backs IsEnabled. Run sets it false and showing the loading indicator clears it;
        /// ScriptFinished or hiding the indicator sets it true again.
        /// </summary>
        private bool _isEnabled;
        private bool _loadingindicatorvisible;
        /// <summary>
        /// Only the LocalExchange setter writes this field; SetExchange passes an exchange to the
        /// store without changing it or raising a notice.
        /// </summary>
        private String _localExchange;
        /// <summary>
        /// Stays null until ResetToolsMenuList first runs, which happens when the first undo entry
        /// is recorded, on undo or redo, or in ResetVM.
        /// </summary>
        private List<ToolsMenuItem> _toolsMenuList;

        private ErrorHandler _showError;
        private EventHandler _needAppHwnd;
        /// <summary>
        /// CheckForDirty uses this to ask whether unsaved changes should be saved; when it is null,
        /// no question is asked and new or open goes ahead without saving.
        /// </summary>
        public DialogHandler ConfirmationHandler;

        private ScriptBuilderCommand _undoCommand;
        private ScriptBuilderCommand _redoCommand;

        /// <summary>
        /// Each entry holds the Undo and Redo delegates for one action plus the Action label shown
        /// in the Undo and Redo menu items; pushing a new entry on the undo stack empties the redo
        /// stack.
        /// </summary>
        private Stack<ScriptBuilderCommandExecutedEventArgs> _commandUndoStack;
        private Stack<ScriptBuilderCommandExecutedEventArgs> _commandRedoStack;
        private ScriptBuilderCommand _clearFilterCommand;
        private ScriptBuilderCommand _clearComponentsCommand;
        private ScriptBuilderCommand _clearTickersCommand;
        private ScriptBuilderCommand<string> _selectDocumentCommand;
        private ScriptBuilderCommand _browseDirectoryCommand;
        private ScriptBuilderCommand _appendScriptCommand;
        private ScriptBuilderCommand<string> _addComponentCommand;
        private ScriptBuilderCommand<Component> _removeComponentCommand;
        private ScriptBuilderCommand<Ticker> _removeTickerCommand;
        private ScriptBuilderCommand _newScriptCommand;
        private ScriptBuilderCommand _openScriptCommand;
        private ScriptBuilderCommand _saveScriptCommand;
        private ScriptBuilderCommand _saveScriptAsCommand;
        private ScriptBuilderCommand _helpCommand;
        private ScriptBuilderCommand _runCommand;
        private ScriptBuilderCommand _cancelCommand;
        private ScriptBuilderCommand<Component> _launchComponentAsyncCommand;

        /// <summary>
        /// CreateNewModel runs before the stacks are created; its ClearFilter call sets the filter
        /// property directly and touches neither stack. AddToUndoStack is hooked to
        /// CommandExecuted, so entries raised through that event land on the undo stack.
        /// </summary>
        public ApplicationViewModel()
        {
            // Initialize the Hwnd
            Hwnd = string.Empty;

            _identifierStore = new IdentifierStore();
            CreateNewModel();
            this.CommandExecuted += AddToUndoStack;
            _commandUndoStack = new Stack<ScriptBuilderCommandExecutedEventArgs>();
            _commandRedoStack = new Stack<ScriptBuilderCommandExecutedEventArgs>();

            IsEnabled = true;
        }

        /// <summary>
        /// Builds a model bound to the shared store's ticker loader and subscribes this view model
        /// to its events, passing title changes on as a TitleMessage. ShowError and NeedAppHwnd are
        /// not attached here, so NewScript attaches them to the new model afterwards. ClearFilter
        /// then resets the filter text and raises its notices.
        /// </summary>
        public void CreateNewModel()
        {
            _model = new ScriptBuilderModel(_identifierStore.LoadTickersFromFile);
            _model.ProgressChanged += OnProgressChanged;
            _model.ScriptFinished += ScriptFinished;
            _model.DoneLoading += DoneLoading;
            _model.StatusChanged += StatusChanged;
            _model.TitleChanged += (newTitle, isDefault) =>
            {
                Messenger.Default.Send(new TitleMessage(newTitle, isDefault));
            };
            ClearFilter();
        }

        /// <summary>
        /// The instructions, exposed to the View for data binding
        /// </summary>
        public List<Instruction> Instructions
        {
            get
            {
                return _model.Instructions;
            }
        }

        /// <summary>
        /// List of Tikers loaded via widgets into the script
        /// </summary>
        public List<Ticker> WidgetTickers
        {
            get
            {
                // The tickers as loaded into the store; InstructionTickers is the list that
                // UpdateResolvedTickers copies into the model to build instructions.
                return _identifierStore.WidgetTickers;
            }
        }

        internal List<Ticker> InstructionTickers
        {
            get
            {
                return _identifierStore.InstructionTickers;
            }
        }

        /// <summary>
        /// The Components, exposed to the view for data binding
        /// </summary>
        public List<Component> Components
        {
            get
            {
                return _model.Components;
            }
        }

        #region SendResults to dialog AVM

        /// <summary>
        /// Gets or sets the type of file that should be outputted from the Application.
        /// </summary>
        public OutputType OutputFileType
        {
            get
            {
                return _model.OutputType;
            }
            set
            {
                // One action applies a value and refreshes the view, so the same code serves do,
                // undo and redo. It sets the model's output type, lets the model update its
                // supported action, then raises the change notice.
                Action<OutputType> typedAction = (OutputType act) =>
                {
                    _model.OutputType = act;
                    _model.UpdateSupportedAction();
                    OnPropertyChanged("OutputFileType");
                };

                Action redo = Curryer.Curry(typedAction, value);
                // Undo is bound to the value the model holds now, so it must be built before redo
                // runs. Changing from type A to type B yields an undo that sets A back.
                Action undo = Curryer.Curry(typedAction, _model.OutputType);

                // The entry goes straight onto the undo stack, which clears the redo history and
                // rebuilds the menu labels. An entry is recorded even when the assigned value
                // equals the current one.
                AddToUndoStack(new ScriptBuilderCommandExecutedEventArgs
                {
                    Undo = undo,
                    Redo = redo,
                    Action = "Modify Output File Type"
                });

                // Applying the change through redo makes the first change identical to what a
                // later redo performs.
                redo.Invoke();
            }
        }

        /// <summary>
        /// Gets or sets whether the result of the script should be sent to the user's vault folder in addition to the local directory
        /// </summary>
        public bool SendResultToVault
        {
            get
            {
                return _model.SendResultToVault;
            }
            set
            {
                // Unlike OutputFileType and GroupBy, this setter records no undo entry, so undo
                // and redo pass over changes to this flag.
                _model.SendResultToVault = value;
                OnPropertyChanged("SendResultToVault");
            }
        }

        /// <summary>
        /// Gets or sets the type of grouping in the xml/JSON file selected by user.
        /// </summary>
        public GroupByType GroupBy
        {
            get
            {
                return _model.GroupBy;
            }
            set
            {
                // Same pattern as OutputFileType without the supported-action update: undo is
                // bound to the current grouping before redo applies the new one, and every
                // assignment records an entry.
                Action<GroupByType> typedAction = (GroupByType gbt) =>
                {
                    _model.GroupBy = gbt;
                    OnPropertyChanged("GroupBy");
                };

                Action redo = Curryer.Curry(typedAction, value);
                Action undo = Curryer.Curry(typedAction, _model.GroupBy);

                AddToUndoStack(new ScriptBuilderCommandExecutedEventArgs
                {
                    Undo = undo,
                    Redo = redo,
                    Action = "Modify Group By"
                });

                redo.Invoke();
            }
        }


        /// <summary>
        /// The file path directory under which the output file will be created.
        /// </summary>
        public string DestinationDirectory
        {
            get
            {
                return _model.DestinationDirectory;
            }
            private set
            {
                // The setter is private, so only the undo and redo actions built by
                // BrowseDirectory use it; the model's SetDirectory makes the actual change.
                _model.SetDirectory(value);
                OnPropertyChanged("DestinationDirectory");
            }
        }

        /// <summary>
        /// Additional Displays/Widgets that are loaded
        /// </summary>
        public List<AdditionalDisplaysTree> AdditionalDisplays
        {
            get
            {
                return _model.AdditionalDisplays;
            }
        }

        /// <summary>
        /// Filter string for the Widgets in the additional display filter
        /// </summary>
        public string AdditionalDisplaysFilterString
        {
            get
            {
                return _model.AdditionalDisplaysFilter;

            }
            set
            {
                // The filtered display list comes from the model, so AdditionalDisplays is
                // announced again. ClearFilterCommandParam is announced so that a bound command
                // parameter is read again and its undo captures the new filter text.
                _model.AdditionalDisplaysFilter = value;
                OnPropertyChanged("AdditionalDisplays");
                OnPropertyChanged("AdditionalDisplaysFilterString");
                OnPropertyChanged("ClearFilterCommandParam");
            }
        }

        /// <summary>
        /// Gets the progress text when script is running
        /// </summary>
        public string ProgressText
        {
            get
            {
                return _model.ProgressText;
            }
        }

        /// <summary>
        /// Gets the value of the script progression.
        /// </summary>
        public double ProgressValue
        {
            get
            {
                return _model.ProgressValue;
            }
        }

        /// <summary>
        /// Gets the value of the script instruction index.
        /// </summary>
        public int ProgressIndex
        {
            get
            {
                return _model.ProgressIndex;
            }
        }

        /// <summary>
        /// Hints for the user while running the model
        /// </summary>
        public string RunHint
        {
            get
            {
                return _model.RunHint;
            }
        }

        #endregion

        /// <summary>
        /// Gets whether the ApplicationViewModel is Enabled, to budget for asyncronous processes
        /// </summary>
        public bool IsEnabled
        {
            get
            {
                return _isEnabled;
            }
            private set
            {
                // RunEnabled depends on this flag, so its notice is raised here as well.
                _isEnabled = value;
                OnPropertyChanged("IsEnabled");
                OnPropertyChanged("RunEnabled");
            }
        }

        /// <summary>
        /// Gets whether the run button is enabled or not
        /// </summary>
        public bool RunEnabled
        {
            get
            {
                // Both the view model and the model must allow running; while loading, IsEnabled
                // is false and Run stays disabled whatever the model reports.
                return this.IsEnabled && _model.RunEnabled;
            }
        }

        /// <summary>
        /// Gets whether there is a script currently running
        /// </summary>
        public bool IsScriptRunning
        {
            get
            {
                return _model.IsScriptRunning;
            }
        }

        /// <summary>
        /// Gets whether the instruction length is valid
        /// </summary>
        public bool ValidInstructionCount
        {
            get
            {
                // The count must be strictly below the limit: with a limit of 50, 49 instructions
                // are valid and 50 are not.
                return this.Instructions.Count < _model.ScriptLimit;
            }
        }

        /// <summary>
        /// Gets or sets whether the Loading indicator is visible
        /// </summary>
        public bool IsLoadingIndicatorVisible
        {
            get
            {
                return _loadingindicatorvisible;
            }
            set
            {
                // If they are different
                if (value ^ _loadingindicatorvisible)
                {
                    // Only a real change acts: setting true twice disables the view model once and
                    // leaves IsEnabled untouched on the second call. Showing the indicator
                    // disables the view model and hiding it enables it again.
                    this.IsEnabled = !value;
                    _loadingindicatorvisible = value;
                    OnPropertyChanged("IsLoadingIndicatorVisible");
                }
            }
        }

        /// <summary>
        /// Gets or sets the local exchange of the Script
        /// </summary>
        public String LocalExchange
        {
            get
            {
                return _localExchange;
            }
            set
            {
                // The store receives the exchange before the field is set and the notice raised.
                _identifierStore.SetExchange(value);
                _localExchange = value;
                this.OnPropertyChanged("LocalExchange");
            }
        }

        /// <summary>
        /// Empty until a view sets Hwnd; the getter treats both an empty string and "0" as unset.
        /// </summary>
        private string _hwnd = String.Empty;
        /// <summary>
        /// Gets and sets the 'Hwnd' property. Setting this property is required
        /// for running scripts or using the component creation workflow.
        /// </summary>
        public String Hwnd
        {
            get
            {
                // When unset, NeedAppHwnd is raised with a null sender and null arguments so a
                // handler can assign Hwnd. The field is read again after the call, so a handler
                // that sets it synchronously makes this get return the new value; otherwise the
                // empty or "0" value comes back.
                if (String.IsNullOrEmpty(_hwnd) || _hwnd == "0")
                {
                    NeedAppHwnd?.Invoke(null, null);
                }
                return _hwnd;
            }
            set
            {
                _hwnd = value;
            }
        }

        /// <summary>
        /// Gets the list of available menu items
        /// </summary>
        public List<ToolsMenuItem> ToolsMenuList
        {
            get { return _toolsMenuList; }
        }

        /// <summary>
        /// Rebuilds the whole menu each time so the Undo and Redo labels name the top entries. With
        /// "Clear Filter" on top of the undo stack the item reads "Undo Clear Filter", and with an
        /// empty stack just "Undo". Null entries sit between groups of items.
        /// </summary>
        public void ResetToolsMenuList()
        {
            _toolsMenuList = new List<ToolsMenuItem>();
            _toolsMenuList.Add(new ToolsMenuItem("New Script", NewScriptCommand));
            _toolsMenuList.Add(new ToolsMenuItem("Open Script...", OpenScriptCommand));
            _toolsMenuList.Add(new ToolsMenuItem("Save Script", SaveScriptCommand));
            _toolsMenuList.Add(new ToolsMenuItem("Save Script As...", SaveScriptAsCommand));
            _toolsMenuList.Add(null);
            _toolsMenuList.Add(new ToolsMenuItem("Run Current Script", RunCommand));
            _toolsMenuList.Add(new ToolsMenuItem("Append Existing Script", AppendScriptCommand));
            string undoString = string.Empty;
            string redoString = string.Empty;
            if (_commandUndoStack.Count > 0)
            {
                undoString = " " + _commandUndoStack.Peek().Action;
            }
            if (_commandRedoStack.Count > 0)
            {
                redoString = " " + _commandRedoStack.Peek().Action;
            }
            _toolsMenuList.Add(new ToolsMenuItem("Undo" + undoString, UndoCommand));
            _toolsMenuList.Add(new ToolsMenuItem("Redo" + redoString, RedoCommand));
            _toolsMenuList.Add(null);
            _toolsMenuList.Add(new ToolsMenuItem("Help", HelpCommand));

            OnPropertyChanged("ToolsMenuList");
        }

        /// <summary>
        /// Gets a formatted List of string of arguments
        /// </summary>
        public List<String> IDWidgetArgs
        {
            get
            {
                // Adds to the list returned by the model's GetIDWidgetArgs; reading Hwnd here may
                // raise NeedAppHwnd first. With Hwnd "1234", the last argument is "PARENT=1234".
                List<String> idWidgetArgs = _model.GetIDWidgetArgs();
                idWidgetArgs.Add("PARENT=" + Hwnd);
                return idWidgetArgs;
            }
        }

        public ErrorHandler ShowError
        {
            get
            {
                return _showError;
            }
            set
            {
                _showError = value;
                // The model's handler is assigned, replacing any earlier one, so errors from the
                // model reach the same handler.
                _model.ShowError = _showError;
            }
        }

        public EventHandler NeedAppHwnd
        {
            get
            {
                return _needAppHwnd;
            }
            set
            {
                _needAppHwnd = value;
                // The field is replaced, but the handler is added to the current model's event
                // with +=, so each set adds one more subscription to that model. A model built
                // later by CreateNewModel gets the handler only through NewScript.
                _model.NeedAppHwnd += _needAppHwnd;
            }
        }

        #region commands

        /// <summary>
        /// Any new action invalidates the redo history, so the redo stack is cleared, and the menu
        /// is rebuilt so that its labels name the new top entries.
        /// </summary>
        private void AddToUndoStack(ScriptBuilderCommandExecutedEventArgs e)
        {
            _commandUndoStack.Push(e);
            _commandRedoStack.Clear();
            ResetToolsMenuList();
        }

        private void UndoRedoLast(bool isUndo)
        {
            // For undo, the popped entry moves to the redo stack; for redo, it moves back to the
            // undo stack.
            Stack<ScriptBuilderCommandExecutedEventArgs> commandedStack = isUndo ? _commandUndoStack : _commandRedoStack;
            Stack<ScriptBuilderCommandExecutedEventArgs> lastStack = isUndo ? _commandRedoStack : _commandUndoStack;
            // The target stack's count is taken before the delegate runs. A redo that runs a
            // command again, as ClearFilterCommandParam's redo does, pushes a new entry onto the
            // undo stack by itself; comparing counts keeps the popped entry from being pushed as
            // well.
            int count = lastStack.Count;
            // Stack.Pop throws InvalidOperationException on an empty stack; UndoCommand and
            // RedoCommand pass CanUndo and CanRedo as their can-execute checks.
            ScriptBuilderCommandExecutedEventArgs ce = commandedStack.Pop();

            if (isUndo)
            {
                ce.Undo.Invoke();
            }
            else
            {
                ce.Redo.Invoke();
            }
            if (lastStack.Count == count)
            {
                // just in case the undo didnt actually add an undo
                lastStack.Push(ce);
            }
            ResetToolsMenuList();
            // An empty undo stack means every recorded change has been undone, so the model is
            // marked clean: one edit followed by one undo leaves the script not dirty.
            if (_commandUndoStack.Count == 0)
            {
                _model.IsDirty = false;
            }
        }

        public bool CanUndo()
        {
            return _commandUndoStack.Count > 0;
        }

        public bool CanRedo()
        {
            return _commandRedoStack.Count > 0;
        }

        public ScriptBuilderCommand UndoCommand
        {
            get
            {
                // Created on first read. It is not subscribed to CommandExecuted, so undoing or
                // redoing is not itself recorded as a new entry.
                return _undoCommand ??
                    (_undoCommand = new ScriptBuilderCommand(
                        () => UndoRedoLast(true),
                        () => CanUndo(), false));
            }
        }

        public ScriptBuilderCommand RedoCommand
        {
            get
            {
                return _redoCommand ??
                    (_redoCommand = new ScriptBuilderCommand(
                        () => UndoRedoLast(false),
                        () => CanRedo(), false));
            }
        }
        /// <summary>
        /// Clears filter string
        /// </summary>
        private void ClearFilter()
        {
            AdditionalDisplaysFilterString = String.Empty;
        }

        /// <summary>
        /// Determines if the filter may be cleared.
        /// </summary>
        /// <returns></returns>
        private bool CanClearFilter()
        {
            return true;
        }

        public ScriptBuilderCommand ClearFilterCommand
        {
            get
            {
                if (_clearFilterCommand == null)
                {
                    // The command's executed event is forwarded to OnCommandExecuted, the same
                    // call that SelectDocument and AddComponent use to record their entries.
                    _clearFilterCommand = new ScriptBuilderCommand(ClearFilter, CanClearFilter, true);
                    _clearFilterCommand.CommandExecuted += OnCommandExecuted;
                }
                return _clearFilterCommand;
            }
        }

        public ScriptBuilderCommandExecutedEventArgs ClearFilterCommandParam
        {
            // Built on every read; because the filter setter announces this property again, a
            // bound command parameter is refreshed whenever the filter text changes.
            get
            {
                // Undo
                Action<string> undoFilterString = (string str) =>
                    AdditionalDisplaysFilterString = str;

                // Redo
                Action redo = () =>
                    _clearFilterCommand.Execute(ClearFilterCommandParam);

                // Undo restores a separate string copy of the text read now. Redo runs the command
                // again with a parameter read at redo time, which records a fresh entry in place
                // of the popped one.
                return new ScriptBuilderCommandExecutedEventArgs
                {
                    Undo = Curryer.Curry(undoFilterString, new string(AdditionalDisplaysFilterString.ToCharArray())),
                    Redo = redo,
                    Action = "Clear Filter"
                };
            }

        }

        /// <summary>
        /// Clears all components on the script
        /// </summary>
        private void ClearComponents()
        {
            _model.ClearComponents();
        }
        /// <summary>
        /// Determines if <see cref="ClearComponents"/> can be called. Currently
        /// Clearing components is not allowed while the script is running.
        /// </summary>
        /// <returns></returns>
        private bool CanClearComponents()
        {
            return (!_model.IsScriptRunning);
        }

        public ScriptBuilderCommand ClearComponentsCommand
        {
            get
            {
                if (_clearComponentsCommand == null)
                {
                    // As with ClearFilterCommand, its executed event is forwarded to
                    // OnCommandExecuted.
                    _clearComponentsCommand = new ScriptBuilderCommand(ClearComponents, CanClearComponents, true);
                    _clearComponentsCommand.CommandExecuted += OnCommandExecuted;
                }
                return _clearComponentsCommand;
            }
        }

        public ScriptBuilderCommandExecutedEventArgs ClearComponentsCommandParam
        {
            get
            {
                // Undo
                Action<List<Component>> undoClear = (List<Component> lc) =>
                    _model.ResetComponents(lc, false);

                // Redo
                Action redo = () =>
                    _clearComponentsCommand.Execute(ClearComponentsCommandParam);

                // Undo is bound to a new list holding the components present when this parameter
                // is read. StatusChanged announces this property again, so a bound parameter
                // follows the current components; clearing three components and undoing passes
                // those three back to ResetComponents.
                return new ScriptBuilderCommandExecutedEventArgs()
                {
                    Undo = Curryer.Curry(undoClear, new List<Component>(_model.Components)),
                    Redo = redo,
                    Action = "Clear Components"
                };
            }
        }

        /// <summary>
        /// Clears all Tickers from the script
        /// </summary>
        private void ClearTickers()
        {
            _identifierStore.ClearAll();
            // After the store is cleared, UpdateResolvedTickers copies the now empty instruction
            // tickers into the model, rebuilds its instructions and broadcasts StatusChanged.
            UpdateResolvedTickers();
            this.OnPropertyChanged("TickersLoaded");
        }

        /// <summary>
        /// Determines if <see cref="ClearTickers"/> can be called. Currently
        /// Clearing tickers is not allowed while the script is running.
        /// </summary>
        /// <returns></returns>
        private bool CanClearTickers()
        {
            return (!_model.IsScriptRunning);
        }


        public ScriptBuilderCommand ClearTickersCommand
        {
            get
            {
                if (_clearTickersCommand == null)
                {
                    _clearTickersCommand = new ScriptBuilderCommand(ClearTickers, CanClearTickers, true);
                    _clearTickersCommand.CommandExecuted += OnCommandExecuted;
                }
                return _clearTickersCommand;
            }
        }

        public ScriptBuilderCommandExecutedEventArgs ClearTickersCommandParam
        {
            get
            {
                // Undo
                Action<List<Ticker>> undoClear = (List<Ticker> lc) =>
                {
                    // Undo rebuilds the store from the snapshot's symbols with a null sort type,
                    // then refreshes the model's tickers and instructions.
                    _identifierStore.SetTickers(lc.Select(x => x.Symbol).ToList(), null);
                    UpdateResolvedTickers();
                    this.OnPropertyChanged("TickersLoaded");
                };

                // Redo
                Action redo = () =>
                    _clearTickersCommand.Execute(ClearTickersCommandParam);

                // The snapshot copies the model's current tickers, which UpdateResolvedTickers
                // sets from the store's instruction tickers; StatusChanged announces this property
                // again so the snapshot follows later changes.
                return new ScriptBuilderCommandExecutedEventArgs()
                {
                    Undo = Curryer.Curry(undoClear, new List<Ticker>(_model.Tickers)),
                    Redo = redo,
                    Action = "Clear Tickers"
                };
            }
        }

        /// <summary>
        /// Will select a new document for the given component
        /// </summary>
        /// <param name="guid"></param>
        private void SelectDocument(string guid)
        {
            // Reading Hwnd may first raise NeedAppHwnd; if the value is still empty or "0", the
            // call fails before anything changes.
            if (this.Hwnd == "0" || String.IsNullOrEmpty(this.Hwnd))
            {
                throw new InvalidOperationException("This command requires that the Hwnd property be set by the consuming view");
            }

            // Guid.Parse throws FormatException on a malformed string, and First throws
            // InvalidOperationException when no component has that Guid.
            Guid gGuid = Guid.Parse(guid);
            Component component = _model.Components.First(c => c.Guid == gGuid);


            // Do
            string oldDoc = component.ScriptDocument;
            // The previous document is kept for undo; the model's SelectDocument returns the new
            // one, given the window handle.
            string newDoc = _model.SelectDocument(component, Hwnd);

            // Undo/Redo
            Action<Component, string> typedAction = (Component comp, String str) =>
                _model.SetDocument(comp, str);
            Action undo = Curryer.Curry2(typedAction, component, oldDoc);
            Action redo = Curryer.Curry2(typedAction, component, newDoc);

            // Here the entry is recorded before redo applies the new document through SetDocument,
            // the reverse of the order used by UpdateTickers and AppendScript.
            OnCommandExecuted(new ScriptBuilderCommandExecutedEventArgs
            {
                Undo = undo,
                Redo = redo,
                Action = "Set Document"
            });
            redo.Invoke();
        }

        /// <summary>
        /// Selecting a new document is not allowed while the script is running.
        /// </summary>
        /// <param name="notUsed"></param>
        /// <returns></returns>
        private bool CanSelectDocument(string notUsed)
        {
            return (!_model.IsScriptRunning);
        }

        public ScriptBuilderCommand<string> SelectDocumentCommand
        {
            get
            {
                // Not subscribed to CommandExecuted; SelectDocument records its own entry through
                // OnCommandExecuted.
                return _selectDocumentCommand ??
                    (_selectDocumentCommand = new ScriptBuilderCommand<string>(SelectDocument, CanSelectDocument));
            }
        }

        private void BrowseDirectory()
        {
            // The current directory is read before the dialog opens so that undo can restore it.
            string currentDir = DestinationDirectory;
            // Do
            string selectedDirectory = _model.SelectDirectory();
            // The model returns this marker string when the C: root is picked; the user is told if
            // a handler is set, and the dialog opens again until another choice or an empty result
            // comes back.
            while (selectedDirectory == "SBERROR_C_ROOT_SELECTED")
            {
                if (ShowError != null)
                {
                    ShowError("C:\\ is not a valid destination directory.", "");
                }
                selectedDirectory = _model.SelectDirectory();
            }

            // Return early if there's nothing to do
            if (String.IsNullOrEmpty(selectedDirectory)) { return; }

            // Reaching here means a non-empty directory was chosen; undo and redo both go through
            // the private DestinationDirectory setter, which calls the model's SetDirectory.
            Action<string> typedAction = (string str) =>
                DestinationDirectory = str;
            Action undo = Curryer.Curry(typedAction, currentDir);
            Action redo = Curryer.Curry(typedAction, selectedDirectory);
            // Redo is not invoked after recording; only a DestinationDirectory notice follows.
            OnCommandExecuted(new ScriptBuilderCommandExecutedEventArgs
            {
                Undo = undo,
                Redo = redo,
                Action = "Set Output Directory"
            });
            OnPropertyChanged("DestinationDirectory");
        }

        private bool CanBrowseDirectory()
        {
            return (!_model.IsScriptRunning);
        }


        public ScriptBuilderCommand BrowseDirectoryCommand
        {
            get
            {
                if (_browseDirectoryCommand == null)
                {
                    _browseDirectoryCommand = new ScriptBuilderCommand(BrowseDirectory, CanBrowseDirectory, false);
                    _browseDirectoryCommand.CommandExecuted += OnCommandExecuted;
                }
                return _browseDirectoryCommand;
            }
        }

        private void AppendScript()
        {
            // Showing the indicator disables the view model until the task hides it again at its
            // end.
            this.IsLoadingIndicatorVisible = true;

            // Build this Dialog's script, and Tell model to update using it.
            Action task = () =>
            {
                // A separate model with its own store opens the script to be appended, so the
                // current model's state is untouched while it loads.
                ScriptBuilderModel sbm = new ScriptBuilderModel(new IdentifierStore().LoadTickersFromFile);
                sbm.Open(Hwnd, false);
                // Current tickers come first, then the opened ones not already present: with
                // current A, B and opened B, C the result is A, B, C. Except uses Ticker's default
                // equality and also drops duplicates within the opened list.
                List<Ticker> tickersToAdd = _model.Tickers.Concat(sbm.Tickers.Except(_model.Tickers)).ToList();
                // Define UndoValue Tickers
                Action<List<Ticker>, List<Component>> restoreAction = (List<Ticker> ticks, List<Component> comps) =>
                {
                    _identifierStore.SetTickers(ticks.Select(x => x.Symbol).ToList(), null);
                    _model.ResetComponents(comps, false);
                    this.OnPropertyChanged("TickersLoaded");
                    this.StatusChanged();
                };
                Action<List<Ticker>, List<Component>> addAction = (List<Ticker> ticks, List<Component> comps) =>
                {
                    _identifierStore.SetTickers(ticks.Select(x => x.Symbol).ToList(), null);
                    _model.ResetComponents(comps, true);
                    this.StatusChanged();
                };
                // Undo is bound to a copy of the widget tickers and to the current Components list
                // before redo runs, so it has to be built before the redo call below.
                Action undo = Curryer.Curry2(restoreAction, new List<Ticker>(this.WidgetTickers), this.Components);
                // Redo passes true to ResetComponents where undo passes false; redo runs once
                // here, before the entry is recorded.
                Action redo = Curryer.Curry2(addAction, tickersToAdd, sbm.Components);
                redo();
                this.OnCommandExecuted(new ScriptBuilderCommandExecutedEventArgs()
                {
                    Undo = undo,
                    Redo = redo,
                    Action = "Append Script"
                });
                // Hiding the indicator from inside the task enables the view model again once the
                // append ends.
                IsLoadingIndicatorVisible = false;
            };

            // Start it on a new thread.
            Task.Factory.StartNew(task);
        }

        /// <summary>
        /// Appending a script file is not allowed while the script is running.
        /// </summary>
        /// <returns></returns>
        private bool CanAppendScript()
        {
            return (!_model.IsScriptRunning);
        }


        public ScriptBuilderCommand AppendScriptCommand
        {
            get
            {
                return _appendScriptCommand ??
                    (_appendScriptCommand = new ScriptBuilderCommand(AppendScript, CanAppendScript, false));
            }
        }


        /// <summary>
        /// Add a component to the script
        /// </summary>
        /// <param name="componentString"></param>
        private void AddComponent(String componentString)
        {
            Component component = _model.CreateComponent(componentString, null);
            // The error is reported when a handler is set, and nothing is added or recorded for a
            // null component.
            if (component == null)
            {
                if (ShowError != null)
                {
                    ShowError("Error adding component to Script.", "");
                }
                return;
            }
            // Undo and redo are bound to the same component instance, so undo removes exactly the
            // object that redo added; the entry is recorded, then applied.
            Action redo = Curryer.Curry(_model.AddComponent, component);
            Action undo = Curryer.Curry(_model.RemoveComponent, component);
            this.OnCommandExecuted(new ScriptBuilderCommandExecutedEventArgs()
            {
                Undo = undo,
                Redo = redo,
                Action = "Add Component"
            });
            redo.Invoke();
        }

        /// <summary>
        /// Determines whether a component can be added to the script
        /// </summary>
        /// <returns></returns>
        private bool CanAddComponent(string unusedParam)
        {
            return (!_model.IsScriptRunning);
        }


        public ScriptBuilderCommand<string> AddComponentCommand
        {
            get
            {
                return _addComponentCommand ??
                    (_addComponentCommand = new ScriptBuilderCommand<string>(AddComponent, CanAddComponent));
            }
        }

        /// <summary>
        /// Removes a component from the script
        /// </summary>
        /// <param name="component"></param>
        private void RemoveComponent(Component component)
        {
            _model.RemoveComponent(component);
        }

        /// <summary>
        /// Passed to RemoveComponentCommand as its undo delegate; it adds the same component object
        /// back to the model.
        /// </summary>
        private void UndoRemoveComponent(Component component)
        {
            _model.AddComponent(component);
        }

        private bool CanRemoveComponent(Component unusedParam)
        {
            return (!_model.IsScriptRunning);
        }


        public ScriptBuilderCommand<Component> RemoveComponentCommand
        {
            get
            {
                if (_removeComponentCommand == null)
                {
                    // The command is built with an undo delegate and an UndoName label, and its
                    // executed event is forwarded to OnCommandExecuted as with the clear commands.
                    _removeComponentCommand = new ScriptBuilderCommand<Component>(RemoveComponent, CanRemoveComponent, UndoRemoveComponent);
                    _removeComponentCommand.UndoName = "Remove Component";
                    _removeComponentCommand.CommandExecuted += OnCommandExecuted;
                }
                return _removeComponentCommand;
            }
        }

        /// <summary>
        /// Remove a ticker from the script
        /// </summary>
        /// <param name="ticker"></param>
        private void RemoveTicker(Ticker ticker)
        {
            _identifierStore.RemoveTicker(ticker);
            // After the removal, the model's tickers and instructions are refreshed from the
            // store.
            UpdateResolvedTickers();
            this.OnPropertyChanged("TickersLoaded");
        }

        private void UndoRemoveTicker(Ticker ticker)
        {
            // Restores by setting the current widget symbols plus the removed symbol at the end,
            // with a null sort type: after B is removed from A, B, C, undo sets A, C, B.
            _identifierStore.SetTickers(this.WidgetTickers.Select(x => x.Symbol).Concat(new[] { ticker.Symbol }).ToList(), null);
            UpdateResolvedTickers();
            this.OnPropertyChanged("TickersLoaded");
        }

        private bool CanRemoveTicker(Ticker unusedParam)
        {
            return (!_model.IsScriptRunning);
        }


        public ScriptBuilderCommand<Ticker> RemoveTickerCommand
        {
            get
            {
                if (_removeTickerCommand == null)
                {
                    _removeTickerCommand = new ScriptBuilderCommand<Ticker>(RemoveTicker, CanRemoveTicker, UndoRemoveTicker);
                    _removeTickerCommand.UndoName = "Remove Ticker";
                    _removeTickerCommand.CommandExecuted += OnCommandExecuted;
                }
                return _removeTickerCommand;
            }
        }

        /// <summary>
        /// Updates the list of tickers to resolve, including their names, or queries used for resolution
        /// </summary>
        /// <param name="newTickers"></param>
        /// <param name="sortType"></param>
        public void UpdateTickers(List<string> newTickers, SortType sortType)
        {
            // Undo
            Action<List<string>, SortType> typedAction = (List<string> ticks, SortType st) =>
            {
                ResolveTickers(ticks, st);
                this.OnPropertyChanged("TickersLoaded");
            };
            // Undo is bound to the current widget symbols and the store's current sort type, read
            // before redo runs so that they still hold the old state.
            Action undo = Curryer.Curry2(typedAction, this.WidgetTickers.Select(x => x.Symbol).ToList(), _identifierStore.SortType);
            Action redo = new Action(() =>
            {
                ResolveTickers(newTickers, sortType);
                this.OnPropertyChanged("TickersLoaded");
            });
            // Redo is applied once here, then the entry is recorded for undo.
            redo();
            OnCommandExecuted(new ScriptBuilderCommandExecutedEventArgs()
            {
                Undo = undo,
                Redo = redo,
                Action = "Modify Tickers"
            });
        }
        /// <summary>
        /// Resolved the passed tickers and sorting type
        /// </summary>
        /// <param name="newTickers"></param>
        /// <param name="sortType"></param>
        public void ResolveTickers(List<string> newTickers, SortType sortType)
        {
            // Every ticker change marks the script dirty, including undo and redo of ticker edits,
            // since both pass through here.
            _model.IsDirty = true;
            _identifierStore.SetTickers(newTickers, sortType);
            UpdateResolvedTickers();
        }

        public void UpdateResolvedTickers()
        {
            // The model works from the store's instruction tickers; after they are assigned,
            // instructions are rebuilt and StatusChanged broadcasts the new state.
            _model.Tickers = InstructionTickers;
            _model.UpdateInstructions();
            StatusChanged();
        }

        /// <summary>
        /// New up a script
        /// </summary>
        private void NewScript()
        {
            // CheckForDirty returns false only when the user cancels the save prompt.
            if (!CheckForDirty()) { return; }

            // New up everything
            ErrorHandler showError = ShowError;
            // The handlers are read from this view model before the model is replaced, then
            // attached to the new model, which CreateNewModel leaves without them.
            EventHandler needAppHwnd = NeedAppHwnd;
            _identifierStore.ClearAll();
            CreateNewModel();
            if (showError != null) { _model.ShowError += showError; }
            if (needAppHwnd != null) { _model.NeedAppHwnd += needAppHwnd; }
            _model.SetTitle(false);

            // DoneLoading hides the indicator and, through ResetVM, empties both undo stacks, so
            // no history carries over to the new script.
            DoneLoading();
        }

        /// <summary>
        /// New is not alloed while a script is currently running.
        /// </summary>
        /// <returns></returns>
        private bool CanNewScript()
        {
            return (!_model.IsScriptRunning);
        }


        public ScriptBuilderCommand NewScriptCommand
        {
            get
            {
                return _newScriptCommand ??
                    (_newScriptCommand = new ScriptBuilderCommand(NewScript, CanNewScript, false));
            }
        }

        private void OpenScript()
        {
            if (!CheckForDirty()) { return; }
            // Showing the indicator disables the view model; DoneLoading, subscribed to the
            // model's event, hides it.
            IsLoadingIndicatorVisible = true;

            // Open runs on a thread-pool task and Hwnd is read inside it, so a NeedAppHwnd handler
            // may run on that thread.
            Task.Factory.StartNew(() =>
            {
                // Build this Dialog's script, and Tell model to update using it.
                _model.Open(Hwnd, false);
            });
            // ResetVM runs at once on the calling thread without waiting for the task, so history
            // is dropped and notices may be raised before the opened script has loaded.
            ResetVM();
        }

        /// <summary>
        /// Open is not alloed while a script is currently running.
        /// </summary>
        /// <returns></returns>
        private bool CanOpenScript()
        {
            return (!_model.IsScriptRunning);
        }


        public ScriptBuilderCommand OpenScriptCommand
        {
            get
            {
                return _openScriptCommand ??
                    (_openScriptCommand = new ScriptBuilderCommand(OpenScript, CanOpenScript, false));
            }
        }

        private void SaveScript(bool saveAs)
        {
            // Save As passes true; the widget tickers are handed to the model to be saved with the
            // script.
            _model.SaveToDisk(saveAs, Hwnd, this.WidgetTickers);
        }

        /// <summary>
        /// Save is not alloed while a script is currently running.
        /// </summary>
        /// <returns></returns>
        private bool CanSaveScript()
        {
            // Saving also requires unsaved changes, so both Save and Save As are disabled for a
            // clean script.
            return (!_model.IsScriptRunning && _model.IsDirty);
        }


        public ScriptBuilderCommand SaveScriptCommand
        {
            get
            {
                return _saveScriptCommand ??
                    (_saveScriptCommand = new ScriptBuilderCommand(() => SaveScript(false), CanSaveScript, false));
            }
        }


        public ScriptBuilderCommand SaveScriptAsCommand
        {
            get
            {
                return _saveScriptAsCommand ??
                    (_saveScriptAsCommand = new ScriptBuilderCommand(() => SaveScript(true), CanSaveScript, false));
            }
        }

        private void Help()
        {
            _model.Help();
        }

        private bool CanHelp()
        {
            return (!_model.IsScriptRunning);
        }

        public ScriptBuilderCommand HelpCommand
        {
            get
            {
                return _helpCommand ??
                    (_helpCommand = new ScriptBuilderCommand(Help, CanHelp, false));
            }
        }

        private void Run()
        {
            // The view model stays disabled until ScriptFinished sets IsEnabled back.
            IsEnabled = false;
            _model.Run();
            OnPropertyChanged("IsScriptRunning");
        }

        /// <summary>
        /// Make sure that at least 1 instruction exists, and that a script is not running
        /// </summary>
        /// <returns></returns>
        private bool CanRun()
        {
            // At least one instruction must be scriptable: three instructions with none having
            // CanScript still leave Run disabled.
            return (_model.Instructions.Count(i => i.CanScript) > 0 && !_model.IsScriptRunning);
        }

        public ScriptBuilderCommand RunCommand
        {
            get
            {
                // Unlike the other commands, a new command is built on every read and the field
                // holds only the latest one.
                _runCommand = new ScriptBuilderCommand(Run, CanRun, false);
                return _runCommand;
            }
        }

        private void Cancel()
        {
            _model.Cancel();
        }

        private bool CanCancel()
        {
            return _model.IsScriptRunning;
        }


        public ScriptBuilderCommand CancelCommand
        {
            get
            {
                return _cancelCommand ??
                    (_cancelCommand = new ScriptBuilderCommand(Cancel, CanCancel, false));
            }
        }

        private void LaunchComponentAsync(Component app)
        {
            // Only COMException is caught; any other exception leaves this method.
            try
            {
                // Cannot open an app in edit mode
                if (app.UnableToEdit)
                {
                    // A component that cannot be edited goes to document selection instead, which
                    // requires Hwnd and records its own undo entry.
                    SelectDocumentCommand.Execute(app.Guid.ToString());
                    return;
                }

                BelreVo.Interop.BelreVoApp.BelreVoAppInternalClass fsa = new BelreVo.Interop.BelreVoApp.BelreVoAppInternalClass();
                JObject componentObject;
                // The display mode is that we'll load the default state of the app into the view.
                if (app.CompDef != null)
                {
                    // When the component has a definition, the keys set below are written into
                    // that same JObject, so they remain on app.CompDef afterwards.
                    componentObject = app.CompDef;
                }
                else
                {
                    // Without a definition, a minimal one names the app type from the component's
                    // name.
                    componentObject = new JObject();
                    componentObject["type"] = app.Name;
                }
                componentObject["DisplayMode"] = true;
                componentObject["EditingInScript"] = true;
                componentObject["ScriptItemID"] = app.Guid.ToString();
                componentObject["ScriptName"] = _model.ScriptName;

                // We need to provide the document syncronously so Apps can show their state without a flicker.
                if (!String.IsNullOrEmpty(app.ScriptDocument))
                {
                    componentObject["ScriptDocument"] = app.ScriptDocument;
                }
                // The definition becomes Lua table text inside a three-line script that opens the
                // app with SaveToWorkspace false, builds an appId string and reports it through
                // ReportProgress with the FROM_LAUNCH_APP; prefix.
                String script = "app = OpenApp({definition=" + SBLuaGen.ConvertToLuaTable(componentObject) + ",SaveToWorkspace=false})\n" +
                    "appIdString = \"{appId=\\\"\" .. app.appId .. \"\\\"}\"\n" +
                    "ReportProgress(\"FROM_LAUNCH_APP;\" .. appIdString)\n";


                // The model is passed to RunScript together with the script text.
                fsa.RunScript(script, _model);
            }
            catch (COMException)
            {
                // A COM failure is reported with the component's name when a handler is set;
                // nothing is recorded for undo.
                if (ShowError != null)
                {
                    ShowError("Failed to open component " + app.Name, "Load Component");
                }
            }
        }

        /// <summary>
        /// Launch a component asyncronously.
        /// </summary>
        /// <returns></returns>
        public ScriptBuilderCommand<Component> LaunchComponentAsyncCommand
        {
            get
            {
                // Executable when the component can be edited or needs a script document; a
                // component that cannot be edited and needs no document leaves the command
                // disabled.
                return _launchComponentAsyncCommand ??
                    (_launchComponentAsyncCommand = new ScriptBuilderCommand<Component>(LaunchComponentAsync, (Component c) => !c.UnableToEdit || c.RequiresScriptDocument));
            }
        }
        #endregion

        /// <summary>
        /// Fresh stacks discard all undo and redo history; the menu is rebuilt with plain Undo and
        /// Redo labels and every bound property is announced again.
        /// </summary>
        private void ResetVM()
        {
            _commandUndoStack = new Stack<ScriptBuilderCommandExecutedEventArgs>();
            _commandRedoStack = new Stack<ScriptBuilderCommandExecutedEventArgs>();
            ResetToolsMenuList();
            StatusChanged();
        }

        private void OnProgressChanged()
        {
            OnPropertyChanged("ProgressText");
            OnPropertyChanged("ProgressValue");
            OnPropertyChanged("ProgressIndex");
        }

        /// <summary>
        /// Definees the operations to do once a script is finished running.
        /// </summary>
        private void ScriptFinished()
        {
            // Assigning IsEnabled already raises IsEnabled and RunEnabled; IsScriptRunning is
            // raised so bindings read the model's finished state, and the message lets listeners
            // check their commands again.
            this.IsEnabled = true;
            this.OnPropertyChanged("IsEnabled");
            this.OnPropertyChanged("RunEnabled");
            this.OnPropertyChanged("IsScriptRunning");
            Messenger.Default.Send(new InvalidateCommandsMessage());
        }

        /// <summary>
        /// Broadcasts that tickers, components and instructions may have changed, then announces
        /// the bound properties again. ClearTickersCommandParam and ClearComponentsCommandParam are
        /// among them, so bound parameters take a fresh snapshot for undo.
        /// </summary>
        private void StatusChanged()
        {
            Messenger.Default.Send(new TickerMessage());
            Messenger.Default.Send(new ComponentMessage());
            Messenger.Default.Send(new InstructionMessage());
            this.OnPropertyChanged("DisplayTickers");
            this.OnPropertyChanged("ClearTickersCommandParam");
            this.OnPropertyChanged("Components");
            this.OnPropertyChanged("ClearComponentsCommandParam");
            this.OnPropertyChanged("Instructions");
            this.OnPropertyChanged("AdditionalDisplays");
            this.OnPropertyChanged("DestinationDirectory");
            this.OnPropertyChanged("OutputFileType");
            this.OnPropertyChanged("SendResultToVault");
            this.OnPropertyChanged("GroupBy");
            this.OnPropertyChanged("ValidInstructionCount");
            // Reading RunCommand builds a new command, and the can-execute change is raised on
            // that instance.
            this.RunCommand.RaiseCanExecuteChanged();
            this.OnPropertyChanged("RunEnabled");
            this.OnPropertyChanged("ProgressText");
            this.OnPropertyChanged("RunHint");
        }

        private void DoneLoading()
        {
            // Runs when the model reports that loading is done and at the end of NewScript; hiding
            // the indicator enables the view model again.
            IsLoadingIndicatorVisible = false;
            ResetVM();
            this.OnPropertyChanged("TickersLoaded");
            Messenger.Default.Send(new InvalidateCommandsMessage());
        }

        internal string StateJson
        {
            set
            {
                // Setting loads the model from JSON text; getting serializes the model together
                // with the widget tickers.
                _model.LoadFromJSON(value);
            }
            get
            {
                return _model.SerializeToJSON(WidgetTickers);
            }
        }

        internal void OpenDefault()
        {
            // Like OpenScript but for the default script, and with no ResetVM call here;
            // DoneLoading hides the indicator, and Hwnd is read on the task's thread.
            IsLoadingIndicatorVisible = true;
            Task.Factory.StartNew(() =>
            {
                _model.Open(Hwnd, true);
            });
        }

        internal bool AttemptLoadSpecified(string scriptname)
        {
            // Returns the model's result for opening the named script with the current Hwnd.
            return _model.OpenSpecified(scriptname, Hwnd);
        }

        internal void AddDeserializedJson(String json)
        {
            _model.AddDeserializedJson(json);
        }

        internal void UpdateComponent(Dictionary<string, string> values)
        {
            string guidString;
            // A null or empty dictionary, or one without UPDATE_ITEM_ID, means there is nothing to
            // update.
            if (values == null || values.Count == 0 || !values.TryGetValue("UPDATE_ITEM_ID", out guidString))
            {
                return;
            }
            string app, description, document, error;
            // Missing keys leave these strings null, which the checks below treat as absent.
            values.TryGetValue("UPDATE_ITEM_ID_COMPDEF", out app);
            values.TryGetValue("UPDATE_ITEM_ID_DESCRIPTION", out description);
            values.TryGetValue("UPDATE_ITEM_ID_DOCUMENT", out document);
            values.TryGetValue("UPDATE_ITEM_ID_ERROR", out error);
            // new Guid throws FormatException for a malformed id; an id that matches no component
            // is ignored.
            Guid guid = new Guid(guidString);
            Component component = this.Components.FirstOrDefault(c => c.Guid == guid);
            if (component == null) { return; }
            // Only a non-empty description replaces the current one.
            if (!String.IsNullOrEmpty(description))
            {
                component.Description = description;
            }
            // For components that need a document, a missing or empty document sets DocumentOk to
            // false and leaves the current document as it is.
            if (component.RequiresScriptDocument)
            {
                if (!String.IsNullOrEmpty(document))
                {
                    _model.SetDocument(component, document);
                }
                else
                {
                    component.DocumentOk = false;
                }
            }

            // This needs to be checked first to ensure that the component's name
            // has not changed with the new state.
            if (!String.IsNullOrEmpty(error))
            {
                ScriptError scriptError = ScriptError.ParseScriptError(error);
                if (ShowError != null)
                {
                    ShowError(scriptError.Message, "Error editing component");
                }

                // The error is shown if a handler is set, the component's state is marked not OK,
                // and processing goes on to the app state.
                component.StateOk = false;
            }
            if (!String.IsNullOrEmpty(app))
            {
                try
                {
                    // A top-level JSON value that is not an object, such as an array, fails the
                    // cast with InvalidCastException; the parsed object is copied into a new
                    // JObject before the model uses it.
                    JObject state = new JObject((JObject)JsonConvert.DeserializeObject(app));
                    _model.UpdateAppId(component, state);
                    _model.ResetCurrentAppId();
                }
                catch (InvalidCastException)
                {
                    if (ShowError != null)
                    {
                        ShowError("Error when deserializing the application state.", "Load State");
                    }
                    // After the error is reported, the exception is rethrown to the caller.
                    throw;
                }

            }

        }

        internal void CleanupForClose()
        {
            // Clear out any unsaved files we have created
            _model.CleanupForClose();
        }

        internal void SetExchange(string exchange)
        {
            // Updates only the store; LocalExchange and its notice stay unchanged.
            _identifierStore.SetExchange(exchange);
        }

        internal bool CheckForDirty()
        {
            // With no unsaved changes or no handler, the caller goes ahead.
            if (_model.IsDirty && ConfirmationHandler != null)
            {
                ConfirmationResponse response = ConfirmationHandler("Would you like to save the changes you made to the script?", "Save Changes");
                // Cancel stops the caller; Yes saves in place rather than through Save As and goes
                // ahead; any other answer goes ahead without saving.
                if (response == ConfirmationResponse.CANCEL) return false;
                if (response == ConfirmationResponse.YES) { _model.SaveToDisk(false, Hwnd, WidgetTickers); }
            }

            return true;
        }
    }
}
