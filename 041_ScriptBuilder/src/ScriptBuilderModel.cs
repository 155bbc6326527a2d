/*
 * Holds a script made of tickers and components, expands them into one instruction per ticker and
 * component pair, and saves, loads and runs that script through the host application. The
 * constructor loads component-library metadata and service-supplied path and display lists that
 * later lookups depend on. Edits to tickers, components, grouping or sort go through
 * HandleChanges, which marks the model dirty and rebuilds Instructions unless _deferUpdate is set;
 * bulk loads set it so the rebuild runs once afterwards. ToScript builds the object that is
 * serialized for saving or turned into Lua for running. While a script runs, the host calls
 * OnScriptProgress, OnScriptCompleted and OnScriptError on this object, which update the progress
 * properties and raise the UI delegates.
 */
using BelreVo.Interop.AtlasLogging;
using BelreVo.Interop.BelreVoApp;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ScriptBuilder.ComponentLibrary;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using System.Xml;

namespace ScriptBuilder
{
    /// <summary>
    /// Implements the host's scripting-client interface because Run and CleanupForClose pass this
    /// object to RunScript, so the host's script callbacks arrive at the On* methods below.
    /// </summary>
    internal class ScriptBuilderModel : IBelreVoAppScriptingClient
    {
        private const int Version = 5;
        /// <summary>
        /// Id returned by RunScript for the script in progress; zero means none is running. The
        /// progress and completion callbacks compare their scriptId against it and ignore messages
        /// for any other script.
        /// </summary>
        private uint _currentScript;
        private string _docname;
        private bool _dirty;
        /// <summary>
        /// While true, HandleChanges and UpdateInstructionCount return at once. Load paths set it
        /// around a batch of edits so that instructions and counts are rebuilt once at the end
        /// rather than after every edit.
        /// </summary>
        private bool _deferUpdate;
        private string _originalTitle;
        /// <summary>
        /// App id reported by a FROM_LAUNCH_APP progress message. When non-empty it changes the
        /// title of script errors and makes CleanupForClose close that app.
        /// </summary>
        private string _currentAppId;
        private string _additionalDisplaysFilter;

        private ScriptBuilderApiCaller _api;

        /// <summary>
        /// Component name to path, parsed from the INSERT_MENU service response; LookupPath checks
        /// it before _additionalDisplaysPaths.
        /// </summary>
        private Dictionary<string, string> _insertPaths;
        private Dictionary<string, string> _additionalDisplaysPaths;
        /// <summary>
        /// Component-library entries keyed by name; if two entries share a name, the later one in
        /// the sorted list replaces the earlier.
        /// </summary>
        private SortedDictionary<string, ComponentInfo> _componentNameToInfo;
        /// <summary>
        /// Ticker symbol to identifier type, cleared and refilled on every UpdateInstructions and
        /// read by IsTickerSupported.
        /// </summary>
        private SortedDictionary<string, string> _tickerToType;
        /// <summary>
        /// Component/ticker guid pairs the user has unchecked. It survives instruction rebuilds, is
        /// saved with the script and restored on load.
        /// </summary>
        private List<Instruction.UnderlyingGuids> _uncheckedInstructions;
        /// <summary>
        /// Tree currently shown; when the filter is empty it is the same list instance as
        /// _unfilteredDisplays, otherwise a pruned copy.
        /// </summary>
        private List<AdditionalDisplaysTree> _additionalDisplays;
        private List<AdditionalDisplaysTree> _unfilteredDisplays;
        private AtlasLogger _atlasLogger;
        /// <summary>
        /// Last parsed progress report; message, ticker index and component index feed
        /// UpdateProgress.
        /// </summary>
        private ProgressInfo _currentProgress;
        /// <summary>
        /// Supplied by the caller; on load it turns the saved symbol list and symbol/guid pairs
        /// into Ticker objects.
        /// </summary>
        private Func<List<string>, List<TickerGuidPair>, List<Ticker>> _getTickerDelegate;
        private GroupByType _groupBy;
        private SortType _sortType;

        public List<Instruction> Instructions { get; private set; }
        public List<Ticker> Tickers { get; internal set; }
        public List<Component> Components { get; private set; }
        public List<AdditionalDisplaysTree> AdditionalDisplays
        {
            get { return _additionalDisplays; }
        }


        /// <summary>
        /// Setting the filter reapplies it at once, so AdditionalDisplays reflects the new text
        /// straight after the assignment.
        /// </summary>
        public string AdditionalDisplaysFilter
        {
            get
            {
                return _additionalDisplaysFilter;
            }
            set
            {
                _additionalDisplaysFilter = value;
                FilterAdditionalDisplays();
            }
        }
        public string DestinationDirectory { get; private set; }

        #region Properties that reflect changes in the UI

        public string ScriptName
        {
            get { return _docname; }
            set { _docname = value; }
        }

        public string RunHint { get; set; }

        public string ProgressText { get; private set; }

        public double ProgressValue { get; private set; }

        public int ProgressIndex { get; private set; }

        public bool IsScriptRunning
        {
            // Running is judged only by a non-zero script id, which EndProgress clears.
            get { return _currentScript != 0; }
        }

        public bool RunEnabled { get; set; }

        /// <summary>
        /// The XOR is true only when the new value differs, so the title is rebuilt and
        /// TitleChanged raised only on a real change.
        /// </summary>
        public bool IsDirty
        {
            get { return _dirty; }
            set
            {
                if (_dirty ^ value)
                {
                    _dirty = value;
                    SetTitle();
                }
            }
        }

        public bool SendResultToVault { get; set; }

        /// <summary>
        /// Defaults to 100 and may be replaced in the constructor by the ScriptLimit property of
        /// the "Script Builder 2" library entry.
        /// </summary>
        public int ScriptLimit = 100;

        #endregion

        public OutputType OutputType { get; set; }

        #region Event handler

        /// <summary>
        /// Plain delegate fields rather than events; every call site checks for null, so any of
        /// them may be left unassigned.
        /// </summary>
        public EventHandler NeedAppHwnd;
        public ErrorHandler ShowError;
        public ScriptFinishedHandler ScriptFinished;
        public TitleChangedHandler TitleChanged;
        public StatusChangedHandler StatusChanged;
        public DoneLoadingHandler DoneLoading;
        public Action ProgressChanged;

        #endregion

        public string OutputTypeString
        {
            // Name of the current enum value, for example "PDF" for OutputType.PDF; it is compared
            // with the entries in a component's SupportedScriptActions list.
            get { return Enum.GetName(typeof(OutputType), OutputType); }
        }

        /// <summary>
        /// The grouping decides the order of Instructions and the index formula in
        /// CalculateInstruction, so a change triggers a rebuild; setting the same value does
        /// nothing.
        /// </summary>
        public GroupByType GroupBy
        {
            get
            {
                return _groupBy;
            }

            set
            {
                if (_groupBy != value)
                {
                    _groupBy = value;
                    HandleChanges();
                }
            }
        }

        
        public SortType SortType
        {
            get
            {
                return _sortType;
            }

            set
            {
                if (_sortType != value)
                {
                    _sortType = value;
                    HandleChanges();
                }
            }
        }

        #region Constructors

        /// <summary>
        /// Construction order matters: the component library must be indexed before the ScriptLimit
        /// lookup and before MakeInitialServiceCalls, whose display parser calls IsActionSupported
        /// against that index. A library failure is rethrown, so the constructor fails too.
        /// </summary>
        public ScriptBuilderModel(Func<List<string>, List<TickerGuidPair>, List<Ticker>> _getTickerDelegate)
        {
            Instructions = new List<Instruction>();
            Tickers = new List<Ticker>();
            Components = new List<Component>();
            DestinationDirectory = SBLuaGen.GetDefaultDirectory();
            _atlasLogger = new AtlasLoggerClass();
            _api = new ScriptBuilderApiCaller();
            _componentNameToInfo = new SortedDictionary< string, ComponentInfo>();
            _tickerToType = new SortedDictionary<string, string>();
            _additionalDisplays = new List<AdditionalDisplaysTree>();
            _additionalDisplaysFilter = String.Empty;
            _docname = String.Empty;
            _currentScript = 0;
            _dirty = false;
            _deferUpdate = false;
            _originalTitle = String.Empty;
            _currentAppId = String.Empty;
            _uncheckedInstructions = new List<Instruction.UnderlyingGuids>();

            this._getTickerDelegate = _getTickerDelegate;
            OutputType = OutputType.PDF;
            // Goes through the property setter, so if the value differs from the field's default
            // it runs HandleChanges on the still-empty lists.
            GroupBy = GroupByType.ID;

            InitComponentLibraryXML();

            ComponentInfo loadedProperties;
            string limitProperty;
            if (_componentNameToInfo.TryGetValue("Script Builder 2", out loadedProperties) && loadedProperties.Properties.TryGetValue("ScriptLimit", out limitProperty))
            {
                // Convert.ToInt32 throws FormatException if the configured value is not a whole
                // number.
                ScriptLimit = Convert.ToInt32(limitProperty);
            }

            // Sets the initial progress values and status text before any script has run.
            ResetProgress();
            MakeInitialServiceCalls();
        }

        /// <summary>
        /// Fetches all components from the online library, sorts them by name and indexes them in
        /// _componentNameToInfo. A ComponentLibraryException is reported through ShowError when it
        /// is assigned, logged under the COMP_LIB_FILE service name and rethrown.
        /// </summary>
        private void InitComponentLibraryXML()
        {
            IComponentLibrary library = new ComponentLibraryOnline();
            List<ComponentInfo> comps;
            try
            {
                comps = new List<ComponentInfo>(library.GetComponents());
                comps.Sort(ComponentInfo.SORT_BY_NAME);
            }
            catch (ComponentLibraryException)
            {
                if (ShowError != null)
                {
                    ShowError("Failed to get components from component library", "Script Builder 2");
                }
                LogServiceError("COMP_LIB_FILE");
                throw;
            }

            foreach (ComponentInfo componentInfo in comps)
            {
                _componentNameToInfo[componentInfo.Name] = componentInfo;
            }
        }
        #endregion

        /// <summary>
        /// Loads the name-to-path maps from the INSERT_MENU and APP_LIST services. A failed call
        /// leaves an empty map and logs the service name, so LookupPath then finds nothing in that
        /// source.
        /// </summary>
        private void MakeInitialServiceCalls()
        {
            string insertPaths;
            if (ServiceCalls.ServiceCall("INSERT_MENU", out insertPaths))
            {
                _insertPaths = (new InsertXmlParser()).Parse(new XmlTextReader(new StringReader(insertPaths)));
            }
            else
            {
                _insertPaths = new Dictionary<string, string>();
                LogServiceError("INSERT_MENU");
            }

            string additionalDisplaysPaths;
            if (ServiceCalls.ServiceCall("APP_LIST", out additionalDisplaysPaths))
            {
                _additionalDisplaysPaths = (new InsertXmlParser()).Parse(new XmlTextReader(new StringReader(additionalDisplaysPaths)));
            }
            else
            {
                _additionalDisplaysPaths = new Dictionary<string, string>();
                LogServiceError("APP_LIST");
            }

            // The display tree is parsed from the same APP_LIST response; IsActionSupported is
            // handed to the parser so it can consult the component library. The filter is then
            // applied once, which with the initial empty filter makes AdditionalDisplays share
            // this list.
            _unfilteredDisplays = (new AdditionalDisplaysParser(IsActionSupported)).Parse(new XmlTextReader(new StringReader(additionalDisplaysPaths)));
            FilterAdditionalDisplays();
        }

        /// <summary>
        /// Logs a single key/value row, "service name" and the service, as a 1×2 array passed by
        /// reference to the usage logger.
        /// </summary>
        private void LogServiceError(string service)
        {
            Array logData = new string[,] { { "service name", service } };
            _atlasLogger.LogUsage("Service call error", ref logData);
        }

        #region Save/Load

        /// <summary>
        /// Without a document name, or when saveAs is set, the host needs a window handle and
        /// saving is done by HWND; otherwise the existing name is sent as DOC_NAME. The script JSON
        /// is HTML-encoded and wrapped in quotes as PARAM. A reply of "FALSE" leaves the name and
        /// dirty flag untouched; any other reply is HTML-decoded and becomes the new document name.
        /// </summary>
        public void SaveToDisk(bool saveAs, string hwnd, List<Ticker> unexpandedTickersToSave)
        {
            List<string> args = new List<string>();

            if (saveAs || string.IsNullOrEmpty(_docname))
            {
                //This is save as case
                if (string.IsNullOrEmpty(hwnd))
                {
                    throw new InvalidOperationException("Cannot complete save as operation without hwnd");
                }
                _api.AllowSetForegroundWindow();
                args.Add("HWND=" + hwnd);
            }
            else
            {
                args.Add("DOC_NAME=" + _docname);
            }

            args.Add("ACTION=SAVE");

            string json = WebUtility.HtmlEncode(SerializeToJSON(unexpandedTickersToSave));
            args.Add("PARAM=\"" + json + "\"");

            object[] appArgs = args.Cast<object>().ToArray();
            object result = _api.RunApp("SCRIPT_BUILDER_DEUX", ref appArgs);
            if ((string)result != "FALSE")
            {
                _docname = WebUtility.HtmlDecode((string)result);
                IsDirty = false;
            }
        }

        /// <summary>
        /// unexpandedTickersToSave, when given, supplies the saved ticker symbols in place of the
        /// current Tickers.
        /// </summary>
        public string SerializeToJSON(List<Ticker> unexpandedTickersToSave)
        {
            Script toSerialize = ToScript(false, unexpandedTickersToSave);
            ScriptBuilderSerializer serializer = new ScriptBuilderSerializer();
            return serializer.Serialize(toSerialize);
        }

        /// <summary>
        /// Builds a version-5 script holding a single action with the output settings, tickers and
        /// one item per component. forRunning chooses the form of the unchecked list: guid objects
        /// for the Lua generator, or strings for the saved file, which LoadFromJSON parses back for
        /// versions 4 and up.
        /// </summary>
        private Script ToScript(bool forRunning, List<Ticker> tickersToSave = null)
        {
            Script script = new Script() { version = 5 };
            List<ScriptAction> scriptActionList = new List<ScriptAction>();
            ScriptAction scriptAction = new ScriptAction();
            scriptActionList.Add(scriptAction);
            script.script = scriptActionList;
            ActionArgs actionArgs = new ActionArgs()
            {
                outputType = OutputType,
                groupBy = GroupBy,
                useVault = SendResultToVault
            };
            scriptAction.args = actionArgs;
            List<Ticker> ticks = tickersToSave ?? Tickers;
            // Symbols come from tickersToSave when given, but the guid pairs on the next lines
            // always come from Tickers, restricted to IDENTIFIER tickers.
            actionArgs.tickers = ticks.Select(s => s.Symbol).ToList();
            actionArgs.tickerGuids = new List<TickerGuidPair>();
            actionArgs.tickerGuids.AddRange(Tickers.Where(t=>t.Type == Ticker.TickerType.IDENTIFIER).Select(t => new TickerGuidPair() { Symbol = t.Symbol, Guid = t.Guid.ToString() }).ToList());
            List<ScriptItem> scriptComponentScriptItemList = new List<ScriptItem>();
            foreach (Component component in Components)
            {
                ScriptItem scriptItem = new ScriptItem();
                scriptItem.type = ComponentType.BASIC_COMPONENT;
                JObject definition;
                // A component without a definition gets a minimal one holding "type", and
                // ScriptDocument when set; ResolveComponents reads "type" back to find the
                // component on load.
                if (component.CompDef != null)
                {
                    definition = JObject.FromObject(component.CompDef);
                }
                else
                {
                    definition = new JObject();
                    definition.Add("type", JToken.FromObject(component.Name));
                    if (component.ScriptDocument != null)
                    {
                        definition.Add("ScriptDocument", component.ScriptDocument);
                    }
                }
                scriptItem.definition = definition;
                scriptItem.description = component.Description;
                scriptItem.scriptDocument = component.ScriptDocument;
                scriptItem.requiresScriptDocument = component.RequiresScriptDocument;
                scriptItem.ignoresTickers = component.IgnoresTickers;
                scriptItem.unableToEdit = component.UnableToEdit;
                scriptItem.dirty = component.Dirty;
                scriptItem.component_name = component.Name;
                scriptItem.GuidString = component.Guid.ToString();
                scriptComponentScriptItemList.Add(scriptItem);
            }
            scriptAction.items = scriptComponentScriptItemList;
            if (forRunning)
            {
                script.uncheckedInstructions = _uncheckedInstructions;
            }
            else
            {
                script.uncheckedInstructionsString = _uncheckedInstructions.Select(ug => ug.ToString()).ToList();
            }
            script.destinationDirectory = DestinationDirectory;
            return script;
        }

        /// <summary>
        /// Loads with action LOAD, or LOAD_DEFAULT when isDefault is set. Unlike OpenSpecified, the
        /// document name is taken before the JSON is parsed, so it is kept even when LoadFromJSON
        /// returns false. When the host returns nothing, the current script stays and only the
        /// rebuild, title and DoneLoading steps run.
        /// </summary>
        public void Open(string hwnd, bool isDefault = false)
        {
            string document, json;
            DoOpen("LOAD" + (isDefault ? "_DEFAULT" : string.Empty), string.Empty, String.Empty, String.Empty, out document, out json, hwnd);
            if (document.Length > 0 && json.Length > 0)
            {
                _docname = document;
                LoadFromJSON(WebUtility.HtmlDecode(json));
            }
            // Deferral makes UpdateInstructions skip its own count update, so the count and status
            // event are produced once by the explicit call that follows.
            _deferUpdate = true;
            UpdateInstructions();
            _deferUpdate = false;
            UpdateInstructionCount();
            SetTitle(isDefault);
            if (DoneLoading != null)
            {
                DoneLoading();
            }
        }

        /// <summary>
        /// The name is adopted only when LoadFromJSON accepts the content. The return value reports
        /// only that the host returned both a name and JSON, so it is true even when loading was
        /// refused.
        /// </summary>
        public bool OpenSpecified(string scriptName, string hwnd)
        {
            string document, json;
            DoOpen("LOAD", scriptName, string.Empty, string.Empty, out document, out json, hwnd);

            if (document.Length > 0 && json.Length > 0 && LoadFromJSON(WebUtility.HtmlDecode(json)))
            {
                _docname = document;
            }

            _deferUpdate = true;
            UpdateInstructions();
            _deferUpdate = false;
            UpdateInstructionCount();
            SetTitle();
            if (DoneLoading != null)
            {
                DoneLoading();
            }
            return document.Length > 0 && json.Length > 0;
        }

        /// <summary>
        /// Sends action, document name, redirect, subdirectory flag and window handle to the host.
        /// For a LOAD action the reply must split on "|||||" into exactly two parts, for example
        /// "Report|||||{...}" gives document "Report" and JSON "{...}". For SELDOC the whole reply
        /// is the document and json is empty; anything else, such as a cancel, yields two empty
        /// strings.
        /// </summary>
        private void DoOpen(string action, string docName, String subdirs, String fdsRedirect, out string document, out string json, String pHwnd)
        {
            _api.AllowSetForegroundWindow();

            string hwnd = "HWND=" + pHwnd;
            object[] appArgs = new object[]{"ACTION=" + action, "DOC_NAME=" + docName,
                                            "BELREVO_REDIRECT=" + fdsRedirect, "OPEN_SUBDIRS=" + subdirs,
                                            hwnd };
            object results = _api.RunApp("SCRIPT_BUILDER_DEUX", ref appArgs);

            string[] parts = ((string)results).Split(new string[] { "|||||" }, StringSplitOptions.None);
            if (action.Contains("LOAD") && parts.Length == 2)
            {
                document = parts[0];
                json = parts[1];
            }
            else if (action == "SELDOC")
            {
                document = (string)results;
                json = "";
            }
            else //Either the script was canceled or something went wrong
            {
                document = "";
                json = "";
            }
        }

        /// <summary>
        /// Returns false for empty content or a version above 5, otherwise applies the script and
        /// returns true. Only the first action of the script is read.
        /// </summary>
        public bool LoadFromJSON(string content)
        {
            if (content.Length == 0)
            {
                return false;
            }
            ScriptBuilderSerializer serializer = new ScriptBuilderSerializer();

            //Deserialize
            Script script = serializer.Deserialize(content);
            if(script.version > 5)
            {
                if (ShowError != null)
                {
                    ShowError("Script was saved using a future version of SB2 and is not compatible with this version.", "Script Builder 2");
                }
                return false;
            }
            ScriptAction scriptAction = script.script[0];
            ActionArgs scriptActionArgs = scriptAction.args;
            List<string> scriptComponentTickerStringList = scriptActionArgs.tickers;
            List<ScriptItem> scriptComponentScriptItemList = scriptAction.items;

            List<Ticker> componentTickerList;
            //Resolve tickers into ticker type and guids after fds verify
            if (script.version >= 4)
            {
                // Version 4 stored each ticker with its parent symbol/guid and an optional child
                // dictionary. This flattens them into parent then children, in order: a parent A
                // with children A1 and A2 becomes A, A1, A2.
                if(script.version == 4)
                {
                    //Handle other ticker types and column expansion
                    List<TickerGuidPair> reordered = new List<TickerGuidPair>();
                    for (int i = 0; i < scriptActionArgs.tickerGuids.Count; i++)
                    {
                        TickerGuidPair tgp = scriptActionArgs.tickerGuids[i];
                        reordered.Add(new TickerGuidPair()
                        {
                            Symbol = tgp.parentSymbol,
                            Guid = tgp.parentGuid
                        });
                        if (tgp.childDictionary != null)
                        {
                            foreach (var child in tgp.childDictionary)
                            {
                                reordered.Add(new TickerGuidPair()
                                {
                                    Symbol = child.Key,
                                    Guid = child.Value
                                });
                            }
                        }
                    }
                    scriptActionArgs.tickerGuids = reordered;
                }

                componentTickerList = _getTickerDelegate(scriptComponentTickerStringList, scriptActionArgs.tickerGuids);
            }
            else
            {
                // Versions before 4 saved no guids, so tickers are resolved from symbols alone.
                componentTickerList = _getTickerDelegate(scriptComponentTickerStringList, new List<TickerGuidPair>());
            }

            //Resolve components into component type and guids after fds verify
            List<Component> componentComponentList = ResolveComponents(scriptComponentScriptItemList);

            // For version 1 the unchecked list is neither read nor reset, so whatever the model
            // held before stays in place.
            if (script.version >= 2)//Version 1 was script altering, so it cannot be reliably handled
            {
                // Versions 2 and 3 stored each unchecked entry as a 36-character component guid
                // followed by the ticker symbol. The component is matched by guid, the ticker by
                // the last current symbol that is a prefix of the stored remainder. Entries that
                // match neither are dropped, so their instructions come back checked, and the user
                // is warned.
                if (script.version < 4)
                {
                    bool someBroken = false;
                    _uncheckedInstructions = new List<Instruction.UnderlyingGuids>();
                    foreach (string uncheckedInstructionString in script.uncheckedInstructionsString)
                    {
                        Guid compGuid = Guid.Parse(uncheckedInstructionString.Substring(0, 36));
                        string tickerSymbol = uncheckedInstructionString.Substring(36);
                        Component c = componentComponentList.FirstOrDefault(comp => comp.Guid == compGuid);
                        Ticker t = componentTickerList.FindLast( tick => tickerSymbol.StartsWith(tick.Symbol) );
                        if(c != null && t != null)
                        {
                            _uncheckedInstructions.Add(new Instruction.UnderlyingGuids(c.Guid, t.Guid));
                        }
                        else
                        {
                            someBroken = true;
                        }                        
                    }
                    if(someBroken && ShowError != null)
                    {
                        ShowError("There were issues deserializing your script. Some unchecked instructions may incorrectly be checked due to a version inconsistency. This error will not appear after re-saving the script.", "Load Script");
                    }
                }
                else
                {
                    // Version 4 and later store the serialized guid pair, which the
                    // UnderlyingGuids string constructor parses directly.
                    _uncheckedInstructions = script.uncheckedInstructionsString.Select(s => new Instruction.UnderlyingGuids(s)).ToList();
                }
            }

            if (script.version >= 3)
            {
                // A saved folder that no longer exists falls back to the default directory, as do
                // scripts older than version 3.
                if (Directory.Exists(script.destinationDirectory))
                {
                    DestinationDirectory = script.destinationDirectory;
                }
                else
                {
                    DestinationDirectory = SBLuaGen.GetDefaultDirectory();
                }
            }
            else
            {
                DestinationDirectory = SBLuaGen.GetDefaultDirectory();
            }

            // Everything up to the reset below runs deferred, so the Reset* calls,
            // UpdateSupportedAction and the GroupBy setter each skip their rebuild. Open and
            // OpenSpecified rebuild afterwards. Empty ticker or component lists leave the current
            // ones in place.
            _deferUpdate = true;
            if (componentTickerList.Count > 0)
            {
                ResetTickers(componentTickerList);
            }
            if (componentComponentList.Count > 0)
            {
                ResetComponents(componentComponentList, false);
            }
            // A legacy output type other than NONE takes precedence over outputType.
            OutputType = scriptActionArgs.legacyOutputType != OutputType.NONE ?
                    scriptActionArgs.legacyOutputType : scriptActionArgs.outputType;
            // Has to follow the OutputType assignment, since it recomputes each component's
            // OutputOk from OutputTypeString.
            UpdateSupportedAction();
            GroupBy = scriptActionArgs.groupBy;
            SendResultToVault = scriptActionArgs.useVault;

            _deferUpdate = false;
            return true;
        }
        #endregion

        /// <summary>
        /// Appending builds a new list; replacing stores the caller's list itself, so later edits
        /// through AddComponent or RemoveComponent also change that list.
        /// </summary>
        public void ResetComponents(List<Component> components, bool isAppend = false)
        {
            if (isAppend)
            {
                Components = Components.Concat(components).ToList();
            }
            else
            {
                Components = components;
            }
            HandleChanges();
        }

        public void AddComponent(Component toAdd)
        {
            Components.Add(toAdd);
            HandleChanges();
        }

        /// <summary>
        /// Stores the caller's list reference, not a copy, so AddTicker and ClearTickers act on
        /// that same list.
        /// </summary>
        public void ResetTickers(List<Ticker> tickers)
        {
            Tickers = tickers;
            HandleChanges();
        }

        public void AddTicker(Ticker toAdd)
        {
            Tickers.Add(toAdd);
            HandleChanges();
        }

        #region Compromise Xml and Json    
        /// <summary>
        /// Turns saved items into components. Items whose "type" has no path, because the component
        /// is not scriptable or is in neither path map, are skipped silently. A missing GuidString
        /// gets a fresh guid. DocumentOk holds when the component declares no
        /// ScriptDocumentExtensions or the item carries a document other than the empty string.
        /// </summary>
        public List<Component> ResolveComponents(List<ScriptItem> complist)
        {
            List<Component> components = new List<Component>();
            foreach (var scriptItem in complist)
            {
                string name = (string)scriptItem.definition["type"];
                string path = LookupPath(name);
                Guid guid = String.IsNullOrEmpty(scriptItem.GuidString) ? Guid.NewGuid() : Guid.Parse(scriptItem.GuidString);
                if (!string.IsNullOrEmpty(path))
                {
                    // The EditingInScript key is removed from the definition before it is kept, as
                    // UpdateAppId also does.
                    scriptItem.definition.Remove("EditingInScript");
                    Component comp = new Component()
                    {
                        Name = name,
                        Path = path,
                        CompDef = scriptItem.definition,
                        Dirty = scriptItem.dirty,
                        Description = scriptItem.description,
                        Guid = guid,
                        ScriptDocument = scriptItem.scriptDocument,
                        RequiresScriptDocument = scriptItem.requiresScriptDocument,
                        IgnoresTickers = scriptItem.ignoresTickers,
                        UnableToEdit = scriptItem.unableToEdit,
                        OutputOk = IsActionSupported(name, OutputTypeString),
                        DocumentOk = !GetComponentInfo(name, "ScriptDocumentExtensions") || scriptItem.scriptDocument != "",
                        StateOk = true
                    };
                    components.Add(comp);
                }
            }

            return components;
        }
        /// <summary>
        /// The JSON's "type" names the component; when CreateComponent finds no path for it,
        /// nothing is added and the dirty flag stays as it was.
        /// </summary>
        public void AddDeserializedJson(string json)
        {
            JObject jo = (JObject)JsonConvert.DeserializeObject(json);
            string name = (string)jo["type"];
            Component comp = CreateComponent(name, jo);
            if (comp != null)
            {
                AddComponent(comp);
                IsDirty = true;
            }
        }
        /// <summary>
        /// Returns null for unknown or unscriptable types. Flags are set from the presence of
        /// library properties, so a component declaring ScriptDocumentExtensions starts with
        /// DocumentOk false and an empty document until SetDocument supplies one.
        /// </summary>
        public Component CreateComponent(string type, JObject compDefObject)
        {
            string path = LookupPath(type);
            if (!string.IsNullOrEmpty(path))
            {
                Component comp = new Component()
                {
                    Name = type,
                    Path = path,
                    CompDef = compDefObject,
                    Description = "",
                    Guid = Guid.NewGuid(),
                    ScriptDocument = "",
                    RequiresScriptDocument = GetComponentInfo(type, "ScriptDocumentExtensions"),
                    IgnoresTickers = GetComponentInfo(type, "ScriptIgnoreTickers"),
                    OutputOk = IsActionSupported(type, OutputTypeString),
                    DocumentOk = !GetComponentInfo(type, "ScriptDocumentExtensions"),
                    UnableToEdit = GetComponentInfo(type, "ScriptNotEditable"),
                    StateOk = true
                };
                return comp;
            }
            return null;
        }

        #endregion

        #region Removal Functions

        public void RemoveComponent(Component toRemove)
        {
            Components.Remove(toRemove);
            HandleChanges();
        }

        public void ClearTickers()
        {
            Tickers.Clear();
            HandleChanges();
        }

        public void ClearComponents()
        {
            Components.Clear();
            HandleChanges();
        }

        #endregion

        /// <summary>
        /// Only components whose first supported action is not TEMPORARILY_DISABLED get a path; the
        /// INSERT_MENU map wins over the APP_LIST map when both contain the name.
        /// </summary>
        private string LookupPath(string name) //Lookup appname in insert dictionary to get new path. return null if value was not found
        {
            string path = "";
            if (!IsComponentScriptable(name))
            {
                return null;
            }
            if (_insertPaths.TryGetValue(name, out path)
                || _additionalDisplaysPaths.TryGetValue(name, out path))
            {
                return path;
            }
            return null;
        }

        /// <summary>
        /// Asks the data service for each ticker's identifier type and caches it in _tickerToType
        /// by symbol. One ticker uses a single fetch; several are joined into one array request,
        /// for A and B: GET_FQL_ARRAY(TICKER_LIST("A B"),"MQ_SB_IDV_TYPE()");. Results are matched
        /// to tickers by position, and a repeated symbol keeps the later result.
        /// </summary>
        private void WhichTickersAreSupported(List<Ticker> tickers)
        {
            object[] results;
            object[] fetchArgs = null;
            if (tickers.Count == 1)
            {
                results = new object[] { _api.FetchData(tickers[0].Symbol, "MQ_SB_IDV_TYPE();", ref fetchArgs) };
            }
            else if (tickers.Count == 0)
            {
                results = new object[] { };
            }
            else
            {
                // The seed opens the call, each step appends the symbol and a space, and the final
                // step trims the trailing space and closes the call.
                string source = tickers.Aggregate("GET_FQL_ARRAY(TICKER_LIST(\"",
                    (current, tick) => string.Format(current + "{0} ", tick.Symbol),
                    output => output.Trim() + "\"),\"MQ_SB_IDV_TYPE()\");");
                results = (object[])_api.FetchData(tickers[0].Symbol, source, ref fetchArgs);
            }
            _tickerToType.Clear();
            for (int i = 0; i < tickers.Count; i++)
            {
                _tickerToType[tickers[i].Symbol] = (string)results[i];
            }
        }

        /// <summary>
        /// Recomputes OutputOk for every component after the output type changes, then rebuilds
        /// unless deferred.
        /// </summary>
        public void UpdateSupportedAction()
        {
            foreach (Component comp in Components)
            {
                comp.OutputOk = IsActionSupported(comp.Name, OutputTypeString);
            }
            HandleChanges();
        }

        /// <summary>
        /// Splits the SupportedScriptActions property on commas without trimming, so "PDF, PRINT"
        /// gives "PDF" and " PRINT". A missing component or property gives an empty array.
        /// </summary>
        private string[] GetSupportedScriptActions(string componentName)
        {
            ComponentInfo loadedProperties;
            string scriptActionProperty;
            if (_componentNameToInfo.TryGetValue(componentName, out loadedProperties) &&
                loadedProperties.Properties.TryGetValue("SupportedScriptActions", out scriptActionProperty))
            {
                return scriptActionProperty.Split(new string[] { ","}, StringSplitOptions.None);
            }
            return new string[] { };
        }

        /// <summary>
        /// Exact, case-sensitive match of currentAction against the component's action list; a
        /// component with no list supports nothing.
        /// </summary>
        public bool IsActionSupported(string componentName, string currentAction)
        {
            return !String.IsNullOrEmpty(GetSupportedScriptActions(componentName).FirstOrDefault(s => s == currentAction));
        }

        private bool IsComponentScriptable(string componentName)
        {
            string[] supportedActions = GetSupportedScriptActions(componentName);
            return supportedActions.Any() && supportedActions[0] != "TEMPORARILY_DISABLED";
        }

        public bool IsTickerSupported(string ticker, string componentName)
        {
            string tickerType;
            _tickerToType.TryGetValue(ticker, out tickerType);
            string supportedTypes;
            ComponentInfo loadedProperties;
            return String.IsNullOrEmpty(tickerType) || tickerType == "@NA" || !_componentNameToInfo.TryGetValue(componentName, out loadedProperties)
                      || !loadedProperties.Properties.TryGetValue("SupportedIDTypes", out supportedTypes)
                      || !String.IsNullOrEmpty(supportedTypes.Split(new string[] {","}, StringSplitOptions.None).FirstOrDefault(s => s == tickerType));
        }

        /// <summary>
        /// Reports only whether the property exists for the component, not its value; a
        /// ScriptNotEditable entry whose value is "FALSE" still yields true.
        /// </summary>
        private bool GetComponentInfo(string name, string propertyToCheck)
        {
            ComponentInfo loadedProperties;
            string property;
            bool hasProperty = false;
            if (_componentNameToInfo.TryGetValue(name, out loadedProperties))
            {
                loadedProperties.Properties.TryGetValue(propertyToCheck, out property);
                hasProperty = property != null;
            }
            return hasProperty;
        }

        /// <summary>
        /// The component must be in the library, because info is dereferenced without a check. Its
        /// document extensions are passed in the document-name slot of DoOpen, subdirectories
        /// default to "TRUE", and the chosen document is applied through SetDocument and returned.
        /// </summary>
        public string SelectDocument(Component component, string hwnd)
        {
            ComponentInfo info;
            _componentNameToInfo.TryGetValue(component.Name, out info);

            string extensions, fdsRedirect;
            info.Properties.TryGetValue("ScriptDocumentExtensions", out extensions);
            info.Properties.TryGetValue("BelrevoRedirect", out fdsRedirect);

            string openSubdirs;
            info.Properties.TryGetValue("ScriptOpenSubdirs", out openSubdirs);
            if (openSubdirs == null)
            {
                openSubdirs = "TRUE";
            }

            string newDocApi, document;
            DoOpen("SELDOC", extensions, openSubdirs, fdsRedirect, out newDocApi, out document, hwnd);

            SetDocument(component, newDocApi);
            return newDocApi;
        }

        /// <summary>
        /// An empty reply or "FALSE" means no document was picked, and the component stays
        /// unchanged; the rebuild runs either way. Choosing a document clears the component's
        /// unchecked entries, so all its instructions become checked again.
        /// </summary>
        public void SetDocument(Component component, string doc)
        {
            if (doc != "FALSE" && !string.IsNullOrEmpty(doc))
            {
                component.ScriptDocument = doc;
                component.DocumentOk = true;
                component.Dirty = true;
                _uncheckedInstructions.RemoveAll(x => x.compGuid == component.Guid);
            }
            HandleChanges();
        }


        /// <summary>
        /// The rebuild is called directly, so it runs even while deferred, and it happens before
        /// component.Dirty is set below; the new instructions copy the Dirty value the component
        /// had before this call. Dirty becomes true when the definition has a property named
        /// activesymbol in any letter case.
        /// </summary>
        public void UpdateAppId( Component component, JObject compDef)
        {
            if (compDef != null)
            {
                compDef.Remove("EditingInScript");
                component.CompDef = compDef;
            }
            UpdateInstructions();
            if (compDef != null && compDef.Properties().Any(property => property.Name.Equals("activesymbol", StringComparison.CurrentCultureIgnoreCase)))
            {
                component.Dirty = true;
            }
            else
            {
                component.Dirty = false;
            }
            IsDirty = true;
        }

        /// <summary>
        /// Single funnel for edits: marks the model dirty, which may update the title, and rebuilds
        /// instructions unless a load has deferred updates.
        /// </summary>
        private void HandleChanges()
        {
            if (_deferUpdate)
                return;
            IsDirty = true;
            UpdateInstructions();
        }

        /// <summary>
        /// Rebuilds the instruction list from scratch and refreshes ticker types first, because
        /// UpdateInstructionHelper reads them.
        /// </summary>
        public void UpdateInstructions()
        {
            int itemNo;
            Instructions.Clear();
            WhichTickersAreSupported(Tickers);
            bool isSegregated = GroupBy == GroupByType.ID;

            //Done to ensure that instructions which ignore tickers are at the top
            for(int i = 0; i < Components.Count; i++)
            {
                // Components that ignore tickers get one instruction each, placed first and paired
                // with ticker 0, which is why at least one ticker is required.
                if(Components[i].IgnoresTickers && Tickers.Count > 0)
                {
                    Instructions.Add(UpdateInstructionHelper(i, 0));
                }
            }

            // With two tickers T1 and T2 and components C1 and C2, ID grouping gives C1T1, C2T1,
            // C1T2, C2T2, and the other grouping gives C1T1, C1T2, C2T1, C2T2.
            // CalculateInstruction uses the same two orders.
            if (isSegregated)
            {
                for (int tickerNo = 0; tickerNo < Tickers.Count; tickerNo++)
                {
                    for (int i = 0; i < Components.Count; i++)
                    {
                        if (!Components[i].IgnoresTickers)
                        {
                            Instructions.Add(UpdateInstructionHelper(i, tickerNo));
                        }
                    }
                }

            }
            else
            {
                for (itemNo = 0; itemNo < Components.Count; itemNo++)
                {
                    if (!Components[itemNo].IgnoresTickers)
                    {
                        // AddRange enumerates the Select at once, so the lambda sees the current
                        // itemNo rather than its final value.
                        Instructions.AddRange(Tickers.Select((t, tickerNo) => UpdateInstructionHelper(itemNo, tickerNo)));
                    }
                }
            }

            // Clears the check on the first instruction whose guid pair is in the unchecked list.
            foreach (Instruction.UnderlyingGuids guid in _uncheckedInstructions)
            {
                var instr = Instructions.FirstOrDefault(i => i.Guids == guid);
                if (instr != null)
                {
                    instr.IsChecked = false;
                }
            }
            // Distinct keeps the first instruction of each group that InstructionComparer deems
            // equal, and dups holds the rest. A kept instruction becomes checked if it or any of
            // its duplicates is checked, and each duplicate is marked not scriptable with a
            // duplicate message.
            var distincts = Instructions.Distinct(new InstructionComparer());
            var dups = Instructions.Except(distincts);
            foreach (var inst in distincts)
            {
                //Find a matching instruction. If one instruction is noscript the other must be too.
                var sames = dups.Where(i => new InstructionComparer().Equals(i, inst));
                if(inst.IsChecked || sames.Any(i=> i.IsChecked))
                {
                    inst.IsChecked = true;
                }
                foreach (var oinst in sames)
                {
                    oinst.SetStatusString(false, "This instruction was detected to be a duplicate.");
                }
            }

            // Also runs UpdateInstructionCount, which does nothing while deferred.
            UpdateInstructionCount();
        }

        /// <summary>
        /// Builds one instruction for the component and ticker at the given positions, checked
        /// unless its guid pair is in the unchecked list. Toggling it later reaches
        /// UpdateCheckedStatus through CheckHandler.
        /// </summary>
        private Instruction UpdateInstructionHelper(int itemNo, int tickerNo)
        {
            Component comp = Components[itemNo];
            // A component that needs a document is valid once it has one, whatever the ticker;
            // otherwise the ticker's cached type decides.
            bool tickerValid = comp.RequiresScriptDocument ? comp.ScriptDocument != "" : IsTickerSupported(Tickers[tickerNo].Symbol, Components[itemNo].Name);
            string tickSymb = Tickers[tickerNo].Symbol;
            string statusString = string.Empty;
            Instruction.UnderlyingGuids guids = new Instruction.UnderlyingGuids(comp.Guid, Tickers[tickerNo].Guid);
            Instruction inst = new Instruction()
            {
                Guids = guids,
                Component = comp.Path,
                CompGuid = comp.GuidString,
                Dirty = comp.Dirty,
                TickerSymbol = tickSymb,
                RequiresDocument = comp.RequiresScriptDocument,
                IsChecked = !_uncheckedInstructions.Contains(guids)
            };
            inst.CheckHandler += UpdateCheckedStatus;
            // Each failed condition appends its message with no separator. The ticker message
            // appears only when DocumentOk holds, so a missing document is not also reported as a
            // ticker problem. With no failures the status text is the component's document.
            if (!comp.OutputOk) statusString += "The component does not support the selected output type.";
            if (!comp.DocumentOk) statusString += "The component requires a document to be selected.";
            if (!tickerValid && comp.DocumentOk) statusString += "The component does not support this ticker type.";
            if (!comp.StateOk) statusString += "The component is not in a scriptable state.";
            if (statusString == string.Empty)
            {
                inst.SetStatusString(true, comp.ScriptDocument);
            }
            else
            {
                inst.SetStatusString(false, statusString);
            }
            return inst;
        }

        /// <summary>
        /// Keeps _uncheckedInstructions free of duplicates and marks the model dirty only when the
        /// set actually changes; the count is refreshed on every toggle.
        /// </summary>
        private void UpdateCheckedStatus(Instruction.UnderlyingGuids guid, bool isChecked)
        {
            if (isChecked)
            {
                if (_uncheckedInstructions.Contains(guid))
                {
                    _uncheckedInstructions.Remove(guid);
                    IsDirty = true;
                }
            }
            else
            {
                if (!_uncheckedInstructions.Contains(guid))
                {
                    _uncheckedInstructions.Add(guid);
                    IsDirty = true;
                }
            }
            UpdateInstructionCount();
        }

        /// <summary>
        /// Builds the status text and run state. Unscripted is components × tickers minus the
        /// scripted count: with 3 components, 2 tickers and 4 scripted, the text is "4 scripted
        /// instructions, 2 unscripted instructions (Limit: 100)". Running needs at least one
        /// ticker, one component and one scripted instruction, with no more scripted than
        /// ScriptLimit.
        /// </summary>
        public void UpdateInstructionCount()
        {
            if (_deferUpdate)
                return;
            int numScripted = GetScriptedTotal();
            string tmp = string.Format("{0} scripted instruction{1}", numScripted, numScripted != 1 ? "s" : "");
            int unscripted = Components.Count * Tickers.Count - numScripted;
            if (unscripted > 0)
                tmp = string.Format("{0}, {1} unscripted instruction{2}", tmp, unscripted, unscripted != 1 ? "s" : "");
            tmp += " (Limit: " + ScriptLimit.ToString() + ")";
            ProgressText = tmp;

            if (Components.Count == 0 || Tickers.Count == 0)
            {
                RunEnabled = false;
                RunHint = "Please enter at least one Identifier and Component to run a script.";
            }
            else if (numScripted == 0)
            {
                RunEnabled = false;
                RunHint = "All instructions are currently unscripted.";
            }
            else if (Components.Count > 0 && Tickers.Count > 0 && numScripted > 0)
            {
                if(numScripted > ScriptLimit)
                {
                    RunEnabled = false;
                    RunHint = "Please limit your script size to "+ ScriptLimit.ToString() + " items.";
                }
                else
                {
                    RunEnabled = true;
                    RunHint = "Run Current Script";
                }
            }

            if (StatusChanged != null)
            {
                StatusChanged();
            }
        }

        /// <summary>
        /// An instruction counts as scripted only when it is checked and CanScript holds.
        /// </summary>
        private int GetScriptedTotal()
        {
            return Instructions.Count(instruction => instruction.IsChecked && instruction.CanScript);
        }

        #region File methods
        /// <summary>
        /// Returns the chosen folder with a trailing separator and stores it as the destination.
        /// The string "SBERROR_C_ROOT_SELECTED" is returned when the selection is exactly C:\, and
        /// an empty string on cancel; in both cases nothing changes.
        /// </summary>
        public string SelectDirectory()
        {
            FolderBrowserDialog dialog = new FolderBrowserDialog()
            {
                Description = "Please select the script output destination folder. "
            };
            dialog.SelectedPath = DestinationDirectory;
            dialog.ShowNewFolderButton = true;
            if (dialog.ShowDialog() == DialogResult.OK)
            {
                if (dialog.SelectedPath != @"C:\")
                {
                    string toReturn = dialog.SelectedPath;
                    if (!toReturn.EndsWith(Path.DirectorySeparatorChar.ToString() ?? ""))
                    {
                        toReturn = toReturn + Path.DirectorySeparatorChar;
                    }
                    DestinationDirectory = toReturn;
                    IsDirty = true;
                    return toReturn;
                }
                return "SBERROR_C_ROOT_SELECTED";
            }
            return string.Empty;
        }

        /// <summary>
        /// Accepts the folder as given, without checking that it exists or adding a separator.
        /// </summary>
        public void SetDirectory(string newDir)
        {
            DestinationDirectory = newDir;
            IsDirty = true;
        }
        #endregion

        #region Running Scripts
        /// <summary>
        /// Generates Lua from the script with running-form unchecked entries and starts it with
        /// this object as callback client; the returned id becomes _currentScript. The document
        /// name defaults to "Untitled" and colons become underscores, so "A:B" runs as "A_B".
        /// </summary>
        public void Run()
        {
            BelreVoAppInternalClass appApi = new BelreVoAppInternalClass();
            try
            {
                ResetProgress();
                string docName = String.IsNullOrEmpty(_docname) ? "Untitled" : _docname;
                docName = docName.Replace(":", "_"); //Colons are illegal on certain file systems and cause scripts to die on those machines.
                string luaBody = SBLuaGen.GenerateLuaScript(ToScript(true), docName, DestinationDirectory);
                _currentScript = appApi.RunScript(luaBody, this);

                // Six fixed rows plus one per component; with 2 components the log array has 8
                // rows of name/value pairs.
                string[,] appData = new string[Components.Count + 6, 2];
                appData[0, 0] = "script name";
                appData[0, 1] = docName;
                appData[1, 0] = "script id";
                appData[1, 1] = _currentScript.ToString() ?? "";
                appData[2, 0] = "number of tickers";
                appData[2, 1] = Tickers.Count.ToString() ?? "";
                appData[3, 0] = "number of components";
                appData[3, 1] = Components.Count.ToString() ?? "";
                appData[4, 0] = "output type";
                appData[4, 1] = OutputType.ToString();
                appData[5, 0] = "all components";
                appData[5, 1] = Components.Aggregate(string.Empty, (soFar, currentComponent) => soFar == string.Empty ? currentComponent.Name : string.Format("{0},{1}", soFar, currentComponent.Name));
                for (int i = 0; i < Components.Count; i++)
                {
                    appData[6 + i, 0] = "scripted component " + i;
                    appData[6 + i, 1] = Components[i].Name;
                }
                Array logData = appData;
                _atlasLogger.LogUsage("Run script", ref logData);
            }
            catch (Exception ex)
            {
                if (ShowError != null)
                {
                    ShowError(ex.Message, "Run Script");
                }
                // A missing file is shown and then treated as completion, which resets progress
                // through OnScriptCompleted; any other exception is shown and rethrown.
                if (ex is FileNotFoundException)
                {
                    OnScriptCompleted((int)_currentScript);
                }
                else
                {
                    throw;
                }
            }
        }

        /// <summary>
        /// Asks the host to stop the running script and shows a full bar with a cancelling message.
        /// _currentScript stays set until the host's completion or error callback runs EndProgress.
        /// A COM failure is shown and rethrown.
        /// </summary>
        public void Cancel()
        {
            if (_currentScript > 0)
            {
                try
                {
                    BelreVoAppInternalClass appApi = new BelreVoAppInternalClass();
                    appApi.StopScript(_currentScript);
                    ProgressValue = 100;
                    ProgressText = "Cancelling Script. Please wait...";
                    ProgressIndex = 0;
                    if (ProgressChanged != null)
                    {
                        ProgressChanged();
                    }
                }
                catch (COMException comException)
                {
                    if (ShowError != null)
                    {
                        ShowError(comException.Message, "Cancel Script");
                    }
                    throw;
                }
            }
        }

        /// <summary>
        /// Completion for any id other than the current script is ignored.
        /// </summary>
        public void OnScriptCompleted(int scriptId)
        {
            if (_currentScript == scriptId)
            {
                EndProgress();
                if (ScriptFinished != null)
                {
                    ScriptFinished();
                }
            }
        }

        /// <summary>
        /// The progress message is read before EndProgress clears it, so the error text can say
        /// what was running. While an app id is set, errors are shown as "Unable to edit
        /// component"; otherwise every message except "Script Execution Terminated" is shown.
        /// </summary>
        public void OnScriptError(int scriptId, string desc)
        {
            ScriptError err = ScriptError.ParseScriptError(desc);
            string msg = _currentProgress.message;
            EndProgress();

            if (_currentAppId.Length != 0) //If unable to edit component show this error
            {
                if (ShowError != null)
                {
                    ShowError(err.Message, "Unable to edit component");
                }
            }
            else if (!err.Message.Equals("Script Execution Terminated"))
            {
                if (ShowError != null)
                {
                    ShowError("Error occurred:\n" + err.Message + "\nWhile " + msg, "Error while running script");
                }
            }
            if (ScriptFinished != null)
            {
                ScriptFinished();
            }
        }

        /// <summary>
        /// Dispatches host messages by keyword; the Regex patterns are plain text, so each test is
        /// a substring check. FROM_LAUNCH_APP stores the app id from the second ';' field whatever
        /// the script id, while progress and output messages for other scripts are dropped.
        /// </summary>
        public void OnScriptProgress(int scriptId, string msg)
        {
            if (Regex.IsMatch(msg, "FROM_LAUNCH_APP")) //Lua is running display an app. 
            {
                string[] data = msg.Split(new string[] { ";" }, StringSplitOptions.None);
                if (data.Length >= 2)
                {
                    _currentAppId = data[1];
                }
            }
            else if (Regex.IsMatch(msg, "REPORT_PROGRESS"))
            {
                if (_currentScript != scriptId)
                {
                    return;
                }

                _currentProgress = ParseProgressMessage(msg);

                UpdateProgress();
            }
            else if (Regex.IsMatch(msg, "OUTPUT_FINISHED"))
            {
                if (_currentScript != scriptId)
                {
                    return;
                }

                string outputFile = string.Empty, fileType = string.Empty;
                // Expects three ';' fields whose last two each hold a '|'-separated pair, taking
                // the second value of each. For example, "OUTPUT_FINISHED;t|PDF;f|C:\\\\out.pdf"
                // gives type PDF and the file C:\out.pdf once doubled backslashes are collapsed.
                string[] outputParts = msg.Split(new string[] { ";" }, StringSplitOptions.None); //Parameters to launch app are seperated by ;
                if (outputParts.Length == 3)
                {
                    fileType = outputParts[1].Split(new string[] { "|" }, StringSplitOptions.None)[1];
                    outputFile = outputParts[2].Split(new string[] { "|" }, StringSplitOptions.None)[1]; //PARAMETER_FORMAT setup. param0|param1.
                    outputFile = outputFile.Replace(@"\\", @"\");
                }

                if (fileType == string.Empty || outputFile == string.Empty)
                {
                    return;
                }
                HandleOuput(outputFile, fileType);
            }
        }

        /// <summary>
        /// Handles output from the script.
        /// </summary>
        /// <param name="fileLocation">Location of the file</param>
        /// <param name="fileType">The type of the file</param>
        public void HandleOuput(string fileLocation, string fileType)
        {
            // A Vault failure is reported but the file is still opened.
            if (SendResultToVault)
            {
                if (!SendFileToVault(fileLocation, (_docname.Length == 0 ? "Untitled Script" : _docname), fileType))
                {
                    if (ShowError != null)
                    {
                        ShowError("Error sending file to Vault!", ""); //Don't fail over to start process
                    }
                }
            }

            //Script should be complete by now
            Process.Start(fileLocation);
        }

        /// <summary>
        /// Sends the output file to the BelreVo Vault
        /// </summary>
        /// <param name="fileLocation">Location of the output file</param>
        /// <param name="scriptName">Name of the script</param>
        /// <param name="fileType">File type</param>
        private bool SendFileToVault(string fileLocation, string scriptName, string fileType)
        {
            // Content type is set only for PDF/PRINT, DOCUMENT and SPREADSHEET; other types leave
            // it unset. The timestamp is whole seconds since 1970-01-01 UTC, truncated to int.
            Vault.Client client = new Vault.Client();
            Vault.Utils.GetMetadataResult metadata = new Vault.Utils.GetMetadataResult();

            //Creates the metadata
            if (fileType == "PDF" || fileType == "PRINT")
            {
                metadata.ContentType = "application/pdf";
            }
            else if (fileType == "DOCUMENT")
            {
                metadata.ContentType = "application/msword";
            }
            else if (fileType == "SPREADSHEET")
            {
                metadata.ContentType = "application/vnd.ms-excel";
            }
            metadata.Title = scriptName;
            metadata.Timestamp = (int)DateTime.UtcNow.Subtract(new DateTime(1970, 1, 1)).TotalSeconds;

            //get file data
            byte[] bytes = File.ReadAllBytes(fileLocation);
            metadata.ContentLength = bytes.GetLength(0);

            // The "Script Builder 2" tag is set through the client and its returned value attached
            // to the upload.
            string tag = client.SetTag("Script Builder 2", true, "#000000");
            metadata.Tags = new List<string> { tag };

            Vault.AddRequest addRequest = new Vault.AddRequest(metadata, bytes);
            var addResult = client.SendRequest(addRequest);

            if (addResult.Success)
            {
                if (ShowError != null)
                {
                    // Success is announced through ShowError with an empty title, showing the text
                    // after the last backslash of the path.
                    ShowError("Successfully added file to BelreVo Drive. Filename: " + fileLocation.Substring(fileLocation.LastIndexOf('\\') + 1), "");
                }
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// idSelected and componentSelected are ticker and component positions from a progress
        /// report; -1 in both marks the output stage or an unrecognised message.
        /// </summary>
        private struct ProgressInfo
        {
            public string message;
            public int idSelected;
            public int componentSelected;
        }

        /// <summary>
        /// Zero positions and an empty message put the bar at the first instruction; the count
        /// refresh restores the instruction summary text.
        /// </summary>
        private void ResetProgress()
        {
            _currentProgress.message = "";
            _currentProgress.componentSelected = 0;
            _currentProgress.idSelected = 0;
            UpdateProgress();
            UpdateInstructionCount();
        }

        /// <summary>
        /// "REPORT_PROGRESS;1;2" gives ticker 1 and component 2 and a text such as "Running 'X' for
        /// 'Y'", omitting the ticker for ticker-ignoring components and adding the document when
        /// one is required. The positions must be valid for the current lists.
        /// "REPORT_PROGRESS;OUTPUT" gives "Compiling Output".
        /// </summary>
        private ProgressInfo ParseProgressMessage(string msg)
        {
            string[] progressParts = msg.Split(new string[] { ";" }, StringSplitOptions.None);
            if (progressParts.Length >= 3)
            {
                int tickNo = Convert.ToInt32(progressParts[1]);
                int itemNo = Convert.ToInt32(progressParts[2]);
                string progressMessage = "Running '" + Components[itemNo].Name + "'";
                if (!Components[itemNo].IgnoresTickers)
                {
                    progressMessage += " for '" + Tickers[tickNo].Symbol + "'";
                }
                if (Components[itemNo].RequiresScriptDocument) //add document if there is one.
                {
                    progressMessage += " with '" + Components[itemNo].ScriptDocument + "'";
                }
                return new ProgressInfo()
                {
                    message = progressMessage,
                    idSelected = tickNo,
                    componentSelected = itemNo
                };
            }
            else if (progressParts.Length == 2 && progressParts[1].Equals("OUTPUT"))
            {
                return new ProgressInfo()
                {
                    message = "Compiling Output",
                    idSelected = -1,
                    componentSelected = -1
                };
            }
            return new ProgressInfo()
            {
                message = "Unknown State",
                idSelected = -1,
                componentSelected = -1
            };
        }

        private void UpdateProgress()
        {
            int scriptedTotal = GetScriptedTotal();
            int absIndex = CalculateInstruction(_currentProgress.componentSelected, _currentProgress.idSelected);

            // Integer arithmetic runs before conversion to double. With 4 scripted instructions
            // and 2 of them before the current row, 100*2/(4+1) gives 40. The +1 keeps the divisor
            // above zero, and in the output stage, where every scripted row counts, the result is
            // 80.
            double scriptProgressDec = (100 * GetScriptedIndex(absIndex)) / (scriptedTotal + 1);
            if (scriptProgressDec < 0)
            {
                scriptProgressDec = 100;
            }
            if (absIndex < -1)
            {
                absIndex = -1;
            }
            ProgressValue = scriptProgressDec > 100 ? 100 : scriptProgressDec;
            ProgressText = _currentProgress.message;
            ProgressIndex = absIndex;

            if (ProgressChanged != null)
            {
                ProgressChanged();
            }
        }

        /// <summary>
        /// Maps a component and ticker position to a row using the same order as
        /// UpdateInstructions: ID grouping with 3 components puts ticker 1, component 2 at 1*3+2 =
        /// 5, while the other grouping uses component × ticker count + ticker. Both positions -1
        /// return Instructions.Count, which marks every row. With no instructions or tickers the
        /// result is -1.
        /// </summary>
        public int CalculateInstruction(int itemNo, int tickNo)
        {
            if (Instructions.Count == 0 || Tickers.Count == 0)
            {
                return -1;
            }
            if (itemNo == -1 && tickNo == -1) //All scripted. Highlight all rows.
            {
                return Instructions.Count;
            }
            int instructionNo;
            switch (GroupBy)
            {
                case GroupByType.ID:
                    instructionNo = tickNo * Components.Count + itemNo;
                    break;
                default:
                    instructionNo = itemNo * Tickers.Count + tickNo;
                    break;
            }
            return instructionNo;
        }

        /// <summary>
        /// Counts scripted instructions before the given row; an index of -1 or past the end never
        /// matches, so every scripted instruction is counted.
        /// </summary>
        private int GetScriptedIndex(int absoluteIndex)
        {
            int soFar = 0;
            for (int i = 0; i < Instructions.Count; i++)
            {
                Instruction inst = Instructions[i];
                if (i == absoluteIndex)
                    break;
                if (inst.IsChecked && inst.CanScript)
                    soFar++;
            }

            return soFar;
        }

        /// <summary>
        /// Clearing the id first makes IsScriptRunning false before the progress reset raises its
        /// events.
        /// </summary>
        private void EndProgress()
        {
            _currentScript = 0;
            ResetProgress();
        }
        #endregion

        /// <summary>
        /// The filter text is used as a case-insensitive regular expression; text that is not a
        /// valid pattern, such as "a(b", is escaped and matched literally. Top-level nodes are
        /// cloned before pruning, and with an empty filter or empty tree the unfiltered list is
        /// shown as is.
        /// </summary>
        public void FilterAdditionalDisplays()
        {
            if (_additionalDisplaysFilter.Length == 0 || _unfilteredDisplays.Count == 0)
            {
                _additionalDisplays = _unfilteredDisplays;
                return;
            }

            List<AdditionalDisplaysTree> tree = _unfilteredDisplays.Select(twig => (AdditionalDisplaysTree)twig.Clone()).ToList();
            Regex filter;
            try
            {
                filter = new Regex(_additionalDisplaysFilter, RegexOptions.IgnoreCase);
            }
            catch (ArgumentException)
            {
                filter = new Regex(Regex.Escape(_additionalDisplaysFilter), RegexOptions.IgnoreCase);
            }
            FilterHelper(tree, null, filter, tree);
            _additionalDisplays = tree;
        }

        /// <summary>
        /// Walks each level backwards so that removals do not shift entries still to be visited.
        /// Leaves stay only when their label matches. A branch that ends with no children is
        /// removed from its parent, or from the top list at the first level; a branch that keeps
        /// children is expanded along with its parent.
        /// </summary>
        private void FilterHelper(List<AdditionalDisplaysTree> tree, AdditionalDisplaysTree current, Regex filter, List<AdditionalDisplaysTree> top)
        {
            for (int i = tree.Count - 1; i >= 0; i--)
            {
                if (tree[i].Children != null)
                {
                    FilterHelper(tree[i].Children, tree[i], filter, top);
                    if (tree[i].Children.Count == 0)
                    {
                        if (current != null)
                        {
                            current.Children.Remove(tree[i]);
                        }
                        else
                        {
                            top.Remove(tree[i]);
                        }
                    }
                    else
                    {
                        tree[i].IsExpanded = true;
                        if (current != null)
                        {
                            current.IsExpanded = true;
                        }
                    }
                }
                else
                {
                    if (!filter.IsMatch(tree[i].Label))
                    {
                        if (current != null)
                        {
                            current.Children.Remove(tree[i]);
                        }
                        else
                        {
                            top.Remove(tree[i]);
                        }
                    }
                }
            }
        }


        #region General funcs
        public void Help()
        {
            object[] helpArgs = 
            {
                String.Format("Module={0}", "SCRIPT_BUILDER"),
                String.Format("Topic={0}", "SB_NEW")
            };
            // Opens the help app on the SCRIPT_BUILDER module, topic SB_NEW.
            _api.StartApp("Online Assistant 2.0", ref helpArgs);
        }

        /// <summary>
        /// Builds e.g. "Script Builder 2 - [Untitled]*": the base title, then the document name or
        /// [Untitled], then '*' when dirty. isDefault is passed to the listener unchanged.
        /// </summary>
        public void SetTitle(bool isDefault = false)
        {
            if (String.IsNullOrEmpty(_originalTitle))
            {
                _originalTitle = "Script Builder 2";
            }
            string newTitle = _originalTitle + " - ";
            if (_docname.Length == 0)
                newTitle += "[Untitled]";
            else
                newTitle += _docname;
            if (IsDirty)
                newTitle += "*";

            if (TitleChanged != null)
            {
                TitleChanged(newTitle, isDefault); //Return title to MainWindow when it is set to update the UI
            }
        }

        /// <summary>
        /// Closes the app reported by FROM_LAUNCH_APP through a CloseApp script and forgets its id,
        /// so a second call does nothing.
        /// </summary>
        public void CleanupForClose()
        {
            if (_currentAppId.Length != 0)
            {
                BelreVoAppInternalClass appApi = new BelreVoAppInternalClass();
                appApi.RunScript("CloseApp(" + _currentAppId + ")", this);
                _currentAppId = "";
            }
        }

        public void ResetCurrentAppId()
        {
            _currentAppId = String.Empty;
            HandleChanges();
        }

        /// <summary>
        /// Reads IdWidgetArguments from the "Script Builder 2" library entry as a comma-separated
        /// list, falling back to four fixed arguments when the entry or property is absent.
        /// </summary>
        public List<string> GetIDWidgetArgs()
        {
            List<string> args = null;
            ComponentInfo sbInfo;
            string argsRaw;
            if (_componentNameToInfo.TryGetValue("Script Builder 2", out sbInfo) && sbInfo.Properties.TryGetValue("IdWidgetArguments", out argsRaw))
            {
                args = argsRaw.Split(new string[] { "," }, StringSplitOptions.None).ToList();
            }
            return args ?? new List<string>()
            {
                "TYPES=EQUITY",
                "ADD_UNIV_LOOKUP=TRUE",
                "WIDGET_SCRIPTBUILDER_MODE=TRUE",
                "OPEN_PORTFOLIO=FALSE"
            }; //Safety valve just in case ComponentLibrary isn't loaded
        }
        #endregion
    }
}
