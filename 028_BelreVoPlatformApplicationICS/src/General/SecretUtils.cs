using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    /// Key-value store of plain settings that reads and writes itself as one JSON object. Keys are
    /// never null or empty, because setters ignore them and parsed state drops the "" key.
    /// </summary>
    public class JsonState
    {
        public string GetStateString()
        {
            return GetStateString(false);
        }

        public string GetStateAsPrettyPrintedString()
        {
            return GetStateString(true);
        }

        /// <summary>
        /// Replaces the whole state only when the JSON parses to a non-null object, so on failure
        /// the old state stays as it was.
        /// </summary>
        public bool SetStateString(string json)
        {
            Dictionary<string, object> state;
            if (!CreateStateFromString(out state, json))
                return false;
            _dict = state;
            return true;
        }

        /// <summary>
        /// Overwrites matching keys and adds new ones but keeps keys that are absent from the
        /// incoming JSON. On a parse failure nothing changes.
        /// </summary>
        public bool MergeStateString(string json)
        {
            Dictionary<string, object> state;
            if (!CreateStateFromString(out state, json))
                return false;

            //insert all the new state entries
            foreach (var pair in state)
            {
                // This is a second guard: parsing has already removed the "" key.
                if (String.IsNullOrEmpty(pair.Key))
                    continue;

                _dict[pair.Key] = pair.Value;
            }
            return true;
        }

        public bool ElementExists(String key)
        {
            return _dict.ContainsKey(key);
        }

        public void SetBool(string key, bool value)
        {
            if (String.IsNullOrEmpty(key))
                return;

            _dict[key] = value;
        }

        /// <summary>
        /// Returns false when the key is missing or its value cannot convert. In both cases outBool
        /// is left untouched, so the caller's default value survives.
        /// </summary>
        public bool TryGetBool(string key, ref bool outBool)
        {
            object val;
            if (!_dict.TryGetValue(key, out val))
                return false;

            try
            {
                // Values read back from JSON come in as long, string and similar types, not as the
                // type that was set, so a conversion is needed. For example, a stored "true"
                // string converts to true.
                outBool = Convert.ToBoolean(val);
                return true;
            }
            catch (Exception ex)
            {
                Core.Logging.AtlasLogger.Warn(String.Format("Bad json conversion: {0}, key: {1}, value: {2}", ex.Message, key, val));
                return false;
            }
        }

        public void SetInt(string key, int value)
        {
            if (String.IsNullOrEmpty(key))
                return;

            _dict[key] = value;
        }

        public bool TryGetInt(string key, ref int outInt)
        {
            object val;
            if (!_dict.TryGetValue(key, out val))
                return false;

            try
            {
                // Numbers parsed from JSON come back as long. A value above int.MaxValue makes
                // this throw OverflowException, which is then logged and reported as false.
                outInt = Convert.ToInt32(val);
                return true;
            }
            catch (Exception ex)
            {
                Core.Logging.AtlasLogger.Warn(String.Format("Bad json conversion: {0}, key: {1}, value: {2}", ex.Message, key, val));
                return false;
            }
        }

        public void SetString(string key, string value)
        {
            if (String.IsNullOrEmpty(key))
                return;

            // Null is stored as an empty string, so a later TryGetString gives "" rather than
            // null.
            _dict[key] = value != null ? value : String.Empty;
        }

        public bool TryGetString(string key, ref string outString)
        {
            object val;
            if (!_dict.TryGetValue(key, out val))
                return false;

            try
            {
                outString = Convert.ToString(val);
                return true;
            }
            catch (Exception ex)
            {
                Core.Logging.AtlasLogger.Warn(String.Format("Bad json conversion: {0}, key: {1}, value: {2}", ex.Message, key, val));
                return false;
            }
        }

        /// <summary>
        /// Supports only string, int and bool. Any other T throws NotSupportedException, even when
        /// the key is missing.
        /// </summary>
        public bool TryGetValue<T>(string key, ref T output)
        {
            Type type = typeof(T);

            if (typeof(String) == type)
            {
                String outString = null;
                if (!TryGetString(key, ref outString))
                    return false;
                output = (T)Convert.ChangeType(outString, type);
            }
            else if (typeof(int) == type)
            {
                int outInt = 0;
                if (!TryGetInt(key, ref outInt))
                    return false;
                output = (T)Convert.ChangeType(outInt, type);
            }
            else if (typeof(bool) == type)
            {
                bool outBool = false;
                if (!TryGetBool(key, ref outBool))
                    return false;
                output = (T)Convert.ChangeType(outBool, type);
            }
            else
                throw new NotSupportedException();

            return true;
        }

        /// <summary>
        /// Like TryGetValue, this supports only string, int and bool and throws for any other type.
        /// </summary>
        public void SetValue<T>(string key, T input)
        {
            Type type = typeof(T);

            if (typeof(String) == type)
            {
                String outString = (String)Convert.ChangeType(input, type);
                SetString(key, outString);
            }
            else if (typeof(int) == type)
            {
                int outInt = (int)Convert.ChangeType(input, type);
                SetInt(key, outInt);
            }
            else if (typeof(bool) == type)
            {
                bool outBool = (bool)Convert.ChangeType(input, type);
                SetBool(key, outBool);
            }
            else
                throw new NotSupportedException();
        }

        public bool RemoveKey(string key)
        {
            return _dict.Remove(key);
        }

        private string GetStateString(bool prettyPrint)
        {
            var formatting = prettyPrint ? Newtonsoft.Json.Formatting.Indented : Newtonsoft.Json.Formatting.None;
            return Newtonsoft.Json.JsonConvert.SerializeObject(_dict, formatting);
        }

        private bool CreateStateFromStringImpl(out Dictionary<string, object> jsonState, string json)
        {
            // Malformed JSON makes this throw, so callers see the exception rather than a false
            // return. The JSON literal "null" yields null and takes the false path.
            jsonState = Newtonsoft.Json.JsonConvert.DeserializeObject<Dictionary<string, object>>(json);
            if (jsonState == null)
                return false;
            // The empty-string key is removed so the rule that no key is empty also holds for
            // parsed state.
            jsonState.Remove(String.Empty); //"" key is invalid, probably from empty string case
            return true;
        }

        private bool CreateStateFromString(out Dictionary<string, object> jsonState, string json)
        {
            // Null or empty input counts as a failure and leaves jsonState null.
            if (String.IsNullOrEmpty(json))
            {
                jsonState = null;
                return false;
            }

            if (CreateStateFromStringImpl(out jsonState, json))
                return true;

            jsonState = null;
            return false;
        }

        private Dictionary<String, object> _dict = new Dictionary<String, object>();
    }

    /// <summary>
    /// Holds the plot, series and argument strings that are passed to a menu entry's click action.
    /// </summary>
    public class FDSChartMenuInfo
    {
        public string Plot { get; set; }
        public string Series { get; set; }
        public string[] Args { get; set; }

        public FDSChartMenuInfo(string plot, string series, string[] strArray)
        {
            Plot = plot;
            Series = series;
            Args = strArray;
        }
    }

    /// <summary>
    /// Takes a MenuGenerator and turns it into desired menus. Use CreateMenu to make
    /// a new menu and RemoveMenu to destroy an old menu:
    ///   This object can be stored or a string representation if you need to destroy it later.
    ///   Again traversing your desired MenuGenerator is the prefect way to re-build the menu.
    /// </summary>
    /// <typeparam name="T">The type to represent this menu. Typically you'll want this to be
    /// an object that contains information on how to remove a menu</typeparam>
    public abstract class MenuManager<T>
    {
        /// <summary>
        /// Takes a MenuGenerator and turns it into a menu.
        /// </summary>
        /// <param name="gen">This object holds the hierarchical structure of a menu.</param>
        /// <returns>Should return an object that can be used by RemoveMenu.</returns>
        public abstract T CreateMenu(MenuGenerator gen);

        /// <summary>
        /// Removes an instance of a menu that was previously created by CreateMenu
        /// </summary>
        /// <param name="menuID">Return value of a previous call to CreateMenu</param>
        public abstract void RemoveMenu(T menuID);

        /// <summary>
        /// Rebuilds the menu identified by menuID from a new generator.
        /// </summary>
        public abstract void UpdateMenu(T menuID, MenuGenerator gen);

        /// <summary>
        /// This class recursively walks through the orginal menu and turns it into some output.
        /// </summary>
        /// <typeparam name="TempArgs">Used by the handles to pass back extra info needed.
        /// For the most part you can ignore this if possible.</typeparam>
        /// <typeparam name="Output">The hiercarical structure used by the handles to look similar
        /// to the orginal menu structure. Should something is submenus and menu items.</typeparam>
        protected class MenuTraverser<TempArgs, Output>
        {
            /// <summary>
            /// Each handler gets the output parent to attach to. The submenu handler must return
            /// the output node that that submenu's own children are attached to.
            /// </summary>
            public MenuTraverser(Action<Output, TempArgs> handleSeparator,
                                 Action<Output, IMenuEntry, TempArgs> handleMenuEntry,
                                 Func<Output, ISubMenu, TempArgs, Output> handleIHasChildren)
            {
                _handleSeparator = handleSeparator;
                _handleMenuEntry = handleMenuEntry;
                _handleIHasChildren = handleIHasChildren;
            }

            //this iterative function will reduce the chance of stack overflows.
            public void BuildMenu(MenuGenerator gen, Output outputRoot, TempArgs args)
            {
                //keep track of what we will need to do later
                Queue<IMenuNode> next = new Queue<IMenuNode>(gen.Root.Children);
                //keep track of our depth
                Stack<MenuTriple<Output>> depth = new Stack<MenuTriple<Output>>();
                //keep track of the number of children the parent needs to make
                depth.Push(new MenuTriple<Output>(gen.Root, outputRoot, gen.Root.Children.Count));

                //make sure there is more to handle then return
                while (next.Count > 0)
                {
                    //continue if the parent has all its children
                    if (depth.Peek().ChildrenToAdd <= 0)
                    {
                        // This parent has received all its children, so later nodes belong to an
                        // outer level. Zero-child submenus are also popped here.
                        depth.Pop();
                        continue;
                    }

                    //get the node so we no it as soon as possible
                    IMenuNode node = next.Dequeue();

                    //decrement the number of children the parent has left over
                    checked
                    {
                        // The counter is decremented before handling so an exhausted parent is
                        // popped on the next pass. Checked arithmetic turns any underflow into an
                        // exception.
                        --depth.Peek().ChildrenToAdd;
                    }

                    //in order for this to work each child that a submenu may have
                    //has to have increased the depth because we are not checking what its children are
                    //when the call the IHasChildrenHandle.

                    if (node is MenuSeparator)
                        _handleSeparator(depth.Peek().OutputParent, args);

                    else if (node is IMenuEntry)
                        _handleMenuEntry(depth.Peek().OutputParent, node as IMenuEntry, args);

                    else if (node is ISubMenu)
                    {
                        //starts a new submenu
                        ISubMenu submenu = node as ISubMenu;

                        //create the desired object for submenus
                        Output parentOut = _handleIHasChildren(depth.Peek().OutputParent, submenu, args);

                        //keeping track of the submenus children to create there menus when at their depth
                        depth.Push(new MenuTriple<Output>(submenu, parentOut, submenu.Children.Count));

                        // The submenu's children are put in front of the rest of the queue so they
                        // are handled before the parent's remaining siblings. The result is a
                        // depth-first, in-order walk that matches the depth stack.
                        Queue<IMenuNode> nextNext = new Queue<IMenuNode>(submenu.Children);
                        while (next.Count > 0)
                            nextNext.Enqueue(next.Dequeue());
                        next = nextNext;
                    }

                    else
                        throw new ApplicationException("Unknown MenuNode type unable to be processed by MenuTraverser");
                }
            }

            /// <summary>
            /// One level of the walk: the input submenu, its output node, and how many of its
            /// children are still to be handled.
            /// </summary>
            private class MenuTriple<OutputT>
            {
                public MenuTriple(ISubMenu inputParent, OutputT outputParent, int childrenToAdd)
                {
                    InputParent = inputParent;
                    OutputParent = outputParent;
                    ChildrenToAdd = childrenToAdd;
                }

                public ISubMenu InputParent { get; set; }
                public OutputT OutputParent { get; set; }
                public int ChildrenToAdd { get; set; }
            }
            //the defined handles that converts into a desired output
            private Action<Output, TempArgs> _handleSeparator;
            private Action<Output, IMenuEntry, TempArgs> _handleMenuEntry;
            private Func<Output, ISubMenu, TempArgs, Output> _handleIHasChildren;
        }
    }


    /// <summary>
    /// Sort of an event arg for the async spool chart call
    /// </summary>
    public class SpoolChartCompletedEventArgs : AsyncCompletedEventArgs
    {
        public object Output { get; private set; }

        /// <summary>
        /// Always reports no error and no cancellation.
        /// </summary>
        public SpoolChartCompletedEventArgs(object output, Object userState)
            : base((Exception)null, false, userState)
        {
            Output = output;
        }
    }


    /// <summary>
    /// Sort of an event arg for the async update chart call
    /// </summary>
    public class UpdateChartCompletedEventArgs : AsyncCompletedEventArgs
    {
        public bool IsChartTickerless { get; private set; }

        public UpdateChartCompletedEventArgs(bool isChartTickerless)
            : base(null, false, null)
        {
            IsChartTickerless = isChartTickerless;
        }

        /// <summary>
        /// Failure case. IsChartTickerless stays false.
        /// </summary>
        public UpdateChartCompletedEventArgs(Exception error)
            : base(error, false, null)
        { }
    }
}
