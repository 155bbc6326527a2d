/*
 * Turns a deserialized Script into the text of a Lua script. The static GenerateLuaScript
 * overloads create a fresh instance per call, because the instance collects state while it
 * generates: the collision-free variable names and the set of named components used.
 * GenerateScript writes a header, wraps every action in StartSBAction and EndSBAction calls inside
 * a runScript function, and emits one open/run/close block per item and ticker through DoAction.
 * After the loop it prepends definitions for the named components, then appends the xpcall
 * wrapper, the cleanup and the argument restoration. Component definitions in JSON become Lua
 * table constructors through ConvertToLuaTable and ConvertToLuaArray.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ScriptBuilder
{
    class SBLuaGen
    {
        /// <summary>
        /// Sanitized by MakeValidFileName; when it is empty, no SetScriptName line is written.
        /// </summary>
        string _scriptName;
        string _destinationDirectory;
        /// <summary>
        /// Static cache for GetDefaultDirectory, shared by all instances and filled on first use.
        /// </summary>
        static string _defaultDirectory;

        /// <summary>
        /// Name of the Lua helper below. The helper opens a named component table via OpenApp and
        /// copies its appId and prevArgs into that table, so later references reuse the same open
        /// app.
        /// </summary>
        const string OpenNamedComponentFunctionName = "ONC";
        const string OpenNamedComponentFunction =
            "function " + OpenNamedComponentFunctionName   + "(c)\n" +
            "local t=OpenApp(c)\n" +
            "if(t~=nil)then\n" +
            "c.appId=t.appId\n" +
            "c.prevArgs=t.prevArgs\n" +
            "end\n" +
            "end\n";
        /// <summary>
        /// Lua table that maps an appId to the arguments the app had before the script changed
        /// them.
        /// </summary>
        const string UniversalScriptHeader = "g_componentRestoreTable = {}\n";
        /// <summary>
        /// Runs after runScript ends, whether it succeeded or not, to give every recorded app its
        /// previous arguments back.
        /// </summary>
        const string GlobalArgRestorationCode = "for key,value in pairs(g_componentRestoreTable) do SetAppArgs({appId=key,args=value}) end";
        /// <summary>
        /// Base names of the EXISTING_COMPONENT items that DoAction meets. After all actions, this
        /// set decides which named component tables and closing lines are emitted.
        /// </summary>
        HashSet<string> _namedComponentsUsed = new HashSet<string>();
        /// <summary>
        /// Every name handed out by GetNonCollidingVarName, so the component variable and the
        /// action variable never share a name.
        /// </summary>
        HashSet<string> _generatedVarNames = new HashSet<string>();

        string _currComponentVarName;
        string _currActionVarName;

        public SBLuaGen(string scriptName, string dest)
        {
            _scriptName = MakeValidFileName(scriptName);

            if (!Directory.Exists(dest))
            {
                throw new FileNotFoundException("Destination directory does not exist.");
            }
            _destinationDirectory = dest;
        }

        /// <summary>
        /// Must run before any action is emitted, because StartAction, EndAction and DoAction write
        /// these names into the Lua code.
        /// </summary>
        private void InitializeVarNames(Script s)
        {
            _currComponentVarName = GetNonCollidingVarName(s, "cc");
            _currActionVarName = GetNonCollidingVarName(s, "ca");
        }

        /// <summary>
        /// Appends a counter starting at 0 until the name is neither a component key nor already
        /// generated. For example, with "cc" taken by a component, "cc0" is tried next, then "cc1".
        /// </summary>
        string GetNonCollidingVarName(Script s, string baseVarName)
        {
            bool colliding;
            int counter = 0;
            string currVarName = baseVarName;
            do
            {
                colliding = false;
                // components can be null, in which case only previously generated names count as
                // collisions.
                if(s.components != null)
                    colliding = s.components.ContainsKey(currVarName);
                colliding = colliding || _generatedVarNames.Contains(currVarName);
                if(colliding)
                {
                    currVarName = baseVarName + counter.ToString();
                    ++counter;
                }
            } while (colliding);
            _generatedVarNames.Add(currVarName);
            return currVarName;
        }

        public static string GenerateLuaScript(Script s)
        {
            // Passes an empty script name, so the generated script has no SetScriptName line.
            return GenerateLuaScript(s, "", GetDefaultDirectory());
        }

        public static string GenerateLuaScript(Script s, string scriptName, string destinationDirectory)
        {
            var sbLuaGen = new SBLuaGen(scriptName,destinationDirectory);
            return sbLuaGen.GenerateScript(s);
        }

        /// <summary>
        /// Replaces each character that is an invalid file name or path character, or whitespace,
        /// with an underscore, keeping the length the same: "My Report" becomes "My_Report".
        /// </summary>
        static string MakeValidFileName(string fileName)
        {
            int lastSlashIndex = Math.Max(fileName.LastIndexOf(':'), fileName.LastIndexOf('/'));
            string lastElement = fileName.Substring(lastSlashIndex + 1);

            var invalidChars = Path.GetInvalidFileNameChars().Union(Path.GetInvalidPathChars()).ToArray();

            return new string(fileName.Select(c => invalidChars.Contains(c) || String.IsNullOrWhiteSpace(c.ToString()) ? '_' : c).ToArray());
        }

        /// <summary>
        /// An item and ticker cell is scripted unless its guid pair is listed in
        /// uncheckedInstructions; the match relies on how UnderlyingGuids defines equality.
        /// </summary>
        bool IsScripted(Instruction.UnderlyingGuids guids, Script s)
        {
            return !(s.uncheckedInstructions.Contains(guids));
        }

        /// <summary>
        /// Takes a compiled script in its JSON representation, returns a string
        /// containing the entire lua script.
        /// </summary>
        /// <param name="s">A compiled Script object</param>
        /// <returns>The lua script as a single string, one line of the script per line.</returns>
        private string GenerateScript(Script s)
        {
            InitializeVarNames(s);
            StringBuilder luaScript = new StringBuilder();
            luaScript.Append(UniversalScriptHeader);
            //Creates name for script if there is one.
            if (_scriptName.Length > 0)
            {
                luaScript.AppendFormat("SetScriptName(\"{0}\")\n", _scriptName);
            }

            // Backslashes are doubled so a Windows path survives inside the Lua string literal:
            // each single backslash between folders is written as two.
            luaScript.AppendFormat("SetDestinationDirectory(\"{0}\")\n", _destinationDirectory.Replace("\\", "\\\\"));
            // All action code goes inside runScript so the xpcall at the end can catch a Lua error
            // and the cleanup lines still run.
            luaScript.Append("function runScript()\n");

            //Starts outer loop for all actions.
            foreach(ScriptAction currAction in s.script)
            {
                StartAction(luaScript, currAction);
                //Ticker list is something we keep around in the data structure even if it is unused.
                if (currAction.args.tickers.Count == 0)
                {
                    // Changes the action's own list so the loops below run once per item with an
                    // empty ticker. DoActionAndProgress still emits the action only if tickerGuids
                    // has a pair with an empty Symbol and a non-empty Guid.
                    currAction.args.tickers.Add(""); //We have to do the action at least once, so we stick in this empty ticker
                }
                
                // groupBy only chooses how the loops nest, and so the order in which the item and
                // ticker blocks appear in the script.
                switch(currAction.args.groupBy)
                {
                    case GroupByType.ID:
                        // The lambda captures s, so each cell is checked against this script's
                        // uncheckedInstructions.
                        ActionById(currAction, luaScript, (Instruction.UnderlyingGuids g) => IsScripted(g, s));
                        break;
                    case GroupByType.ITEM:
                        ActionByItem(currAction, luaScript, (Instruction.UnderlyingGuids g) => IsScripted(g, s));
                        break;
                }
                
                
                EndAction(luaScript);
            }


            // This runs after the action loop because DoAction fills _namedComponentsUsed while it
            // emits the actions.
            if(_namedComponentsUsed.Count > 0)
            {
                //Build script for restoring named component info
                StringBuilder namedCompGenScript, namedComRestorationScript;
                namedCompGenScript = new StringBuilder(OpenNamedComponentFunction);
                namedComRestorationScript = new StringBuilder();
                foreach(string componentName in _namedComponentsUsed)
                {
                    // A base name that is missing from s.components throws KeyNotFoundException
                    // here.
                    JsonComponent c = s.components[componentName];
                    // Defines a global table per named component, such as name={definition={...}},
                    // which ONC fills with appId and prevArgs when the app is first opened.
                    namedCompGenScript.AppendFormat("{0}={{definition={1}}}\n", componentName, ConvertToLuaTable(c.definition));
                    namedComRestorationScript.AppendFormat("if({0}.prevArgs==nil) then CloseApp({0}) end\n", componentName);
                }
                // Inserted at the start so the helper and the named tables exist as globals before
                // runScript is defined and called.
                luaScript.Insert(0, namedCompGenScript);
                // Appended before the closing end of runScript, so named apps whose prevArgs is
                // nil are closed once, after every action.
                luaScript.Append(namedComRestorationScript);
            }

            luaScript.Append("end\n"); //ends runScript() function def
            // s receives the success flag and e the error. CleanupApps and argument restoration
            // run either way, and only then is the error re-raised, with level 0 so Lua adds no
            // position to the message.
            luaScript.Append("s,e = xpcall(runScript,ErrorHandler)\n");
            luaScript.Append("CleanupApps()\n");
            luaScript.Append(GlobalArgRestorationCode);
            luaScript.Append("\nif(not s) then error(e,0)end\n");
            return luaScript.ToString();
        }

        /// <summary>
        /// Stores the handle from StartSBAction in the action variable. An OutputType not listed
        /// below produces StartSBAction() with no argument.
        /// </summary>
        void StartAction(StringBuilder luaScript, ScriptAction action)
        {
            luaScript.AppendFormat("{0} = StartSBAction(", _currActionVarName);
            switch (action.args.outputType)
            {
                case OutputType.PDF:
                    luaScript.Append("\"PDF\"");
                    break;
                case OutputType.PRINT:
                    luaScript.Append("\"PRINT\"");
                    break;
                case OutputType.SPREADSHEET:
                    luaScript.Append("\"SPREADSHEET\"");
                    break;
                case OutputType.DOCUMENT:
                    luaScript.Append("\"DOCUMENT\"");
                    break;
                case OutputType.NONE:
                    luaScript.Append("\"NONE\"");
                    break;
            }
            luaScript.Append(")\n");
        }

        void EndAction(StringBuilder luaScript)
        {
            // Marks the output stage of the action before EndSBAction closes it.
            luaScript.AppendFormat("ReportProgress(\"REPORT_PROGRESS;OUTPUT\")\n");
            luaScript.AppendFormat("EndSBAction({0})\n", _currActionVarName);
        }

        /// <summary>
        /// Item-major order: with 2 items and 3 tickers, the cells come as (item 0, ticker 0),
        /// (item 0, ticker 1), (item 0, ticker 2), then the same three tickers for item 1.
        /// </summary>
        void ActionByItem(ScriptAction action, StringBuilder script, Func<Instruction.UnderlyingGuids, bool> isInstructionScripted)
        {
            //Outer loop: for each component
            for (int itemNo = 0; itemNo < action.items.Count; itemNo++)
            {
                //Inner Loop: for each ticker
                for (int tickerNo = 0; tickerNo < action.args.tickers.Count; tickerNo++)
                {
                    DoActionAndProgress(action, script, itemNo, tickerNo, isInstructionScripted);
                }
            }
        }

        /// <summary>
        /// Ticker-major order: the same 2 items and 3 tickers come as (ticker 0, item 0), (ticker
        /// 0, item 1), then (ticker 1, item 0), and so on up to ticker 2.
        /// </summary>
        void ActionById(ScriptAction action, StringBuilder script, Func<Instruction.UnderlyingGuids, bool> isInstructionScripted)
        {
            //Outer loop: for each ticker
            for (int tickerNo = 0; tickerNo < action.args.tickers.Count; tickerNo++)
            {
                //Inner Loop: for each ID
                for (int itemNo = 0; itemNo < action.items.Count; itemNo++)
                {
                    DoActionAndProgress(action, script, itemNo, tickerNo, isInstructionScripted);
                }
            }
        }

        void DoActionAndProgress(ScriptAction action, StringBuilder script, int itemNo, int tickerNo, Func<Instruction.UnderlyingGuids, bool> isInstructionScripted)
        {
            // Progress is written even for cells skipped below, as
            // REPORT_PROGRESS;tickerNo;itemNo, so every cell reports exactly once.
            ReportProgress(itemNo, tickerNo, script);

            string ticker = action.args.tickers[tickerNo];

            // Takes the first pair whose Symbol equals the ticker. With no match, an empty
            // TickerGuidPair supplies a null Guid, which skips the cell.
            string guid = (action.args.tickerGuids.FirstOrDefault(tgm => tgm.Symbol == ticker) ?? new TickerGuidPair()).Guid;

            if(!String.IsNullOrEmpty(guid) && isInstructionScripted(new Instruction.UnderlyingGuids(action.items[itemNo].GuidString, guid)))
            {
                DoAction(action.items[itemNo], ticker, script);
            }
        }

        private static void ReportProgress(int itemNo, int tickerNo, StringBuilder script)
        {
            script.AppendFormat("ReportProgress(\"REPORT_PROGRESS;{0};{1}\")\n",tickerNo, itemNo);
        }

        /// <summary>
        /// Escapes backslashes and double quotes, so the text can stand inside a Lua string literal.
        /// </summary>
        private static string LuaString(string text)
        {
            // Backslashes are escaped first; escaping quotes first would double the backslash
            // added before each quote. For example, the text a"b\c becomes a\"b\\c.
            return text.Replace(@"\", @"\\").Replace("\"", "\\\"");
        }

        /// <summary>
        /// BASIC_COMPONENT opens a fresh app from its definition without saving it to the
        /// workspace. EXISTING_COMPONENT reuses the global table named by baseComponent, calling
        /// ONC only while that table has no appId, and sets varname to the table or to nil. FILE
        /// opens the escaped file name.
        /// </summary>
        static void OpenApp(ScriptItem item, string varname, StringBuilder script)
        {
            switch (item.type)
            {
                case ComponentType.BASIC_COMPONENT:
                    script.AppendFormat("{0}=OpenApp({{definition={1},SaveToWorkspace=false}})\n", varname, ConvertToLuaTable(item.definition));
                    break;
                case ComponentType.EXISTING_COMPONENT:
                    script.AppendFormat("if({0}.appId==nil) then {1}({0}) end\n", item.baseComponent, OpenNamedComponentFunctionName);
                    script.AppendFormat("if({0}.appId~=nil) then {1}={0} else {1}=nil end\n", item.baseComponent, varname);
                    break;
                case ComponentType.FILE:
                    script.AppendFormat("{0}=OpenFile({{fileName=\"{1}\"}})\n", varname, LuaString(item.fileName));
                    break;
            }
        }
        /// <summary>
        /// Overwrites position in the caller's JObject with top 0 and left 0 before converting, so
        /// the object passed in is changed as well.
        /// </summary>
        static public string ConvertToLuaTable(JObject jCompDef)
        {
            //Resolve compatibility problem caused by default position saving implementation
            JObject newGlobalPosition = new JObject();
            newGlobalPosition.Add("top", 0);
            newGlobalPosition.Add("left", 0);
            jCompDef["position"] = newGlobalPosition;

            StringBuilder script = new StringBuilder();
            ConvertToLuaTable(jCompDef, script);
            return script.ToString();
        }
        /// <summary>
        /// Writes a Lua table constructor recursively, and a null object becomes {}. Keys that pass
        /// IsCleanKey are written bare and others as ["key"], for example {top=0,["my-key"]=1}.
        /// </summary>
        static void ConvertToLuaTable(JObject jCompDef, StringBuilder script)
        {
            script.Append("{");
            bool firstElement = true;
            
            if(jCompDef != null)
            {
                foreach (KeyValuePair<string, JToken> jVar in jCompDef)
                {
                    if (!firstElement)
                        script.Append(",");
                    else
                        firstElement = false;

                    if(IsCleanKey(jVar.Key))
                        script.Append(jVar.Key);
                    else
                    {
                        script.AppendFormat("[\"{0}\"]", jVar.Key);
                    }
                    script.Append("=");
                    switch (jVar.Value.Type)
                    {
                        case JTokenType.Array:
                            ConvertToLuaArray((JArray)jVar.Value, script);
                            break;
                        case JTokenType.Boolean:
                            if ((bool)jVar.Value)
                                script.Append("true");
                            else
                                script.Append("false");
                            break;
                        case JTokenType.Integer:
                            script.Append((int)jVar.Value);
                            break;
                        case JTokenType.Float:
                            // The "R" format with the invariant culture keeps enough digits to
                            // round-trip and always uses a dot, so 1.5 is never written as 1,5
                            // under a comma locale.
                            script.Append(((double)jVar.Value).ToString("R", CultureInfo.InvariantCulture));
                            break;
                        case JTokenType.Null:
                            script.Append("{}"); // Our convention is that we ignore null values but we need to maintain index for arrays so we use an empty object
                            break;
                        case JTokenType.Object:
                            ConvertToLuaTable((JObject)jVar.Value, script);
                            break;
                        case JTokenType.String:
                            string str = (string)jVar.Value;
                            // Strings starting with '!' carry a marker: "!!x" is written as the
                            // literal "!x", "!bABC" is written as Data("ABC"), and any other
                            // second character throws. A lone "!" is written as a plain string.
                            if(str.Length >= 2 && str[0] == '!')
                            {
                                //Handle escape sequences
                                switch(str[1])
                                {
                                    case '!':
                                        script.AppendFormat("\"{0}\"",LuaString(str.Remove(0,1)));
                                        break;
                                    case 'b':
                                        script.AppendFormat("Data(\"{0}\")",str.Remove(0,2));
                                        break;
                                    default:
                                        throw new ArgumentException("Unrecognized escape sequence in json string: \"" + str.Substring(0,2) + "\"");
                                }
                            }
                            else
                            {
                                //escape special characters
                                script.AppendFormat("\"{0}\"", LuaString(str));
                            }
                            break;
                        default:
                            throw new ArgumentException("Unexpected JTokenType in component definition:" + jVar.Key + ":" + jVar.Value.Type.ToString());
                    }
                }
            }
            script.Append("}");
        }

        /// <summary>
        /// Decides whether a key can stand as a bare Lua name: "top" and "_x1" pass, while "2col"
        /// and "my-key" do not.
        /// </summary>
        static bool IsCleanKey(string key)
        {
            //First character should not be a digit. Alllowable keys only have characters, underscores, and digits
            if (key.Length > 0 && Char.IsDigit(key[0]))
                return false;
            return key.All(c => Char.IsDigit(c) || Char.IsLetter(c) || c == '_');
        }

        /// <summary>
        /// Array elements are written by position only. Nulls become {} so later elements keep
        /// their index, and strings are written as literals without the '!' marker handling used
        /// for object values.
        /// </summary>
        static void ConvertToLuaArray(JArray jArray, StringBuilder script)
        {
            //Don't use AppendLine here since that puts everything on one line and I worry we have some line length limitation at play.
            script.Append("{");
            bool firstElement = true; // This is a rough hack to avoid calling string.Length on the StringBuilder.

            foreach(JToken jVal in jArray)
            {
                if (!firstElement)
                    script.Append(",");
                else
                    firstElement = false;

                switch (jVal.Type)
                {
                    case JTokenType.Array:
                        ConvertToLuaArray((JArray)jVal, script);
                        break;
                    case JTokenType.Boolean:
                        if ((bool)jVal)
                            script.Append("true");
                        else
                            script.Append("false");
                        break;
                    case JTokenType.Integer:
                        script.Append((int)jVal);
                        break;
                    case JTokenType.Float:
                        script.Append(((double)jVal).ToString("R", CultureInfo.InvariantCulture));
                        break;
                    case JTokenType.Null:
                        script.Append("{}");
                        break;
                    case JTokenType.Object:
                        ConvertToLuaTable((JObject)jVal, script);
                        break;
                    case JTokenType.String:
                        script.AppendFormat("\"{0}\"", LuaString((string)jVal));
                        break;
                    default:
                        throw new ArgumentException("Unexpected JTokenType in component definition:" + jVal.Type.ToString());
                }
            }

            script.Append("}");
        }

        /// <summary>
        /// Emits one guarded block per cell: open the app, skip everything if that failed and the
        /// variable is nil, and otherwise run the action with the ticker and the optional appArgs.
        /// </summary>
        void DoAction(ScriptItem item, string id, StringBuilder script)
        {
            string varname = _currComponentVarName;
            OpenApp(item, varname, script);
            script.AppendFormat("if({0}== nil) then\n", varname);
            script.Append("else\n");
            script.AppendFormat("RunSBAction({{appId={0}.appId,actionID={1}", varname, _currActionVarName);
            script.AppendFormat(",ticker=\"{0}\"", id);
            if (item.additionalArgs != null)
            {
                script.Append(",appArgs=");
                ConvertToLuaTable(item.additionalArgs, script);
            }
            script.Append("})\n");
            // Named components stay open for later cells and are closed at the end of runScript;
            // other apps are closed right after the action when their prevArgs is nil. The line
            // that follows records prevArgs only for an appId not yet in g_componentRestoreTable,
            // so the earliest arguments are the ones restored.
            if(item.type == ComponentType.EXISTING_COMPONENT)
            {
                // This is a HashSet, so a base used in many cells is defined and closed only once.
                _namedComponentsUsed.Add(item.baseComponent);
            }
            else
            {
                script.AppendFormat("if({0}.prevArgs==nil) then CloseApp({0}) end\n", varname);
            }
            //Check to see if we need entries in our arg restoration table
            script.AppendFormat("if({0}.prevArgs~=nil and g_componentRestoreTable[{0}.appId]==nil) then g_componentRestoreTable[{0}.appId]={0}.prevArgs end\n", varname);
            //End that if==nil check
            script.Append("end\n");
        }
        /// <summary>
        /// Reads the templates folder from the registry on the first call and caches it. A missing
        /// or empty value falls back to a fixed folder.
        /// </summary>
        public static string GetDefaultDirectory()
        {
            if(_defaultDirectory == null)
            {
                var val = Microsoft.Win32.Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\BelreVo\File Locations", "BelreVoDir", null) as string;
                _defaultDirectory = val != null && val.Length > 0 ? val : @"C:\ProgramData\BelreVo\User Data\Templates\";
            }
            return _defaultDirectory;
        }
    }
}
