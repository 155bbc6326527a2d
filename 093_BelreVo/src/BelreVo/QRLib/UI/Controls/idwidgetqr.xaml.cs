/*
 * Code-behind for a typeahead identifier picker. Typed text is debounced by a 300 ms timer, then
 * sent as a JSON "typeahead" command through FdsXlc.FctCommand, and the JSON it returns fills the
 * view model's TAItem list shown in a popup. Picking an item by mouse or keyboard, a tool or
 * toolbar lookup, or the clear button raises IDWEventRaised with an operation and one item or a
 * list, clears the text box and sends an "addinlru" command. SetArgs sets which buttons and list
 * items are visible and turns on single-id mode, which strips index flags from results. Keyboard
 * handling moves focus between the text box, the result list and a three-entry sub list of
 * operations.
 */
using BelreVo.Platform.Presentation;
using BelreVo.QRLib.Service;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Threading;

namespace BelreVo.QRLib.UI.Controls
{
	/// <summary>
	/// Interaction logic for id widget
	/// </summary>
	partial class IdWidgetQR : UserControl
	{
        /// <summary>
        /// Flag struct through plugin
        /// </summary>
        internal class Flag
        {
            /// <summary>
            /// Properties start as empty strings and false, so callers can set only the properties
            /// they need and the rest serialize as those values instead of null.
            /// </summary>
            public Flag() { pattern = ""; cipat = ""; singleid = false; }
            /// <summary>
            /// Holds either the typed text or a lookup kind such as "id", "series" or "pa",
            /// depending on which command builds the flag.
            /// </summary>
            public string pattern { get; set; }
            /// <summary>
            /// Comes from the CIPAT argument, except in the IndexList and PA lookups, which set
            /// fixed values.
            /// </summary>
            public string cipat { get; set; }
            public bool singleid { get; set; }
        };

        /// <summary>
        /// Operation to raise to upper level
        /// </summary>
        internal class IDWEventArgs : EventArgs
        {
            /// <summary>
            /// sublistbox_PreviewKeyDown casts the sub list's selected index straight to this enum,
            /// so the first three members must stay in this order: 0 is AddItem, 1 AddContent, 2
            /// SwapContent.
            /// </summary>
            internal enum Operation
            {
                AddItem, AddContent, SwapContent, AddPeersAsIndex, AddPeersConstituents, AddList, ClearAll
            }

            /// <summary>
            /// Excluded from JSON, so the "addinlru" command built in RaiseIDWEventArgs carries
            /// only the item or the list and not the operation.
            /// </summary>
            [JsonIgnore]
            public Operation Op { get; private set; }

            /// <summary>
            /// Omitted from the JSON when null, so an AddList or ClearAll event serializes without
            /// this property.
            /// </summary>
            [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
            public TAItem TAItem { get; private set; }

            [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
            public List<TAItem> LsTAItem { get; private set; }

            /// <summary>
            /// Either taitem or lstaitem is normally null: single-item operations pass an item,
            /// AddList passes a list, and ClearAll passes neither.
            /// </summary>
            public IDWEventArgs(Operation op, TAItem taitem, List<TAItem> lstaitem) { Op = op; TAItem=taitem; LsTAItem=lstaitem; }
        }

        /// <summary>
        /// Lookup modes offered by the tools list
        /// </summary>
        internal enum eLookupMode
        {
            /// <summary>
            /// listboxToolsSelected casts a tools list item's Tag straight to this enum, so those
            /// tags must hold these values.
            /// </summary>
            Identifier, Series, IndexList, PA
        }

        /// <summary>
        /// Raised through RaiseIDWEventArgs, which calls it synchronously and then sends the
        /// "addinlru" command.
        /// </summary>
        public EventHandler<IDWEventArgs> IDWEventRaised;

        // private integration method for integration with client specific services
        // to notify the parent of this control on any event
        private void RaiseIDWEventArgs(IDWEventArgs args)
        {
            // SetText blocks the TextChanged handler, so clearing the box here does not start a
            // new typeahead query.
            SetText("");

            // The "addinlru" command is sent only when a listener is attached. Its flag is the
            // event args, which serialize to just the item and/or list because Op is ignored.
            if (IDWEventRaised != null)
            {
                IDWEventRaised(this, args);

                var options = new Options {keyword="addinlru", flag=args};
                var json=JsonConvert.SerializeObject(options);
                // The reply is written into retjson and not read.
                string retjson="";
                FdsXlc.FctCommand(json, ref retjson);
            }
        }
        #region xaml support
        /// <summary>
        /// id widget view model
        /// </summary>
        public IDWViewModel IDWViewModel { get { return _idwViewModel; } }
        /// <summary>
        /// Created once with the control and set as its DataContext in the constructor, so XAML
        /// bindings and the code-behind share the same instance.
        /// </summary>
        private IDWViewModel _idwViewModel = new IDWViewModel();

        // id widget control constructor
        public IdWidgetQR()
        {
            InitializeComponent();

            // Null installs the default prompt and tooltip before any SetHintText call from
            // outside.
            SetHintText(null);

            textboxTypeahead.TextChanged    +=new TextChangedEventHandler(textboxTextChangedEventHandler);
            textboxTypeahead.GotKeyboardFocus += new KeyboardFocusChangedEventHandler(textboxGotKeyboardFocus);
            textboxTypeahead.PreviewMouseLeftButtonDown += new MouseButtonEventHandler(textboxPreviewMouseLeftButtonDown);

            // Each keystroke restarts this timer, so the query runs only after 300 ms without
            // typing. For example, typing four characters quickly sends one query, not four.
            timerTextChanged = new DispatcherTimer() { Interval = TimeSpan.FromMilliseconds(300) };
            timerTextChanged.Tick += new EventHandler(OnTimerTickTextChanged);

            this.DataContext = _idwViewModel;

            // The window hooks wait for Loaded because Window.GetWindow finds no window until the
            // control is in a window's visual tree.
            this.Loaded += (o, e) =>
            {                
                // Close the dropdown menu when the window is clicked.
                Window window = Window.GetWindow(this);
                if (window != null)
                {
                    // A click anywhere in the window, or the window losing activation, runs
                    // UncheckPopupToggles to close the LRU and tools toggles.
                    window.PreviewMouseDown += wndPreviewMouseDown;
                    window.Deactivated += wndDeactivated;
                }
            };
        }
        /// <summary>
        /// Set Hint text for text box
        /// </summary>
        /// <param name="hinttext"></param>
        public void SetHintText(string hinttext)
        {
            // Only null falls back to the default text, so an empty string is kept as given.
            string newhinttext = (hinttext ?? "Type here to change Report Constituents or to add an Identifier");
            HintTextService.SetHintText(textboxTypeahead, newhinttext);
            // The tooltip drops trailing spaces, while the hint keeps the text unchanged.
            _idwViewModel.tooltip = newhinttext.TrimEnd(' ');
        }

        /// <summary>
        /// True only when the SINGLE_ID argument is exactly "TRUE". Any other case or spelling
        /// counts as false.
        /// </summary>
        private bool IsSingleId { get; set; }

        /// <summary>
        /// Set the parameter to control the ux appearance of id widget
        /// </summary>
        public void SetArgs(Dictionary<string, string> args)
        {            
            // TryGetValue sets the out field to null when the key is missing, which is why the
            // checks below use ?? "".
            args.TryGetValue("CIPAT", out _cipat);         
            args.TryGetValue("SINGLE_ID", out _singleId);
            this.IsSingleId = _singleId == "TRUE";
            // The tools button shows when CIPAT is missing or empty or contains "T". For example,
            // "PT" shows it and "P" hides it.
            _idwViewModel.buttonToolsVisibility = ((_cipat ?? "") == "" || (_cipat??"").Contains("T")) ? Visibility.Visible : Visibility.Collapsed;
            // The index-list tool is hidden in single-id mode.
            _idwViewModel.listboxitemListIndexVisibility = IsSingleId ? Visibility.Collapsed : Visibility.Visible;

            // ustr is reused for every key. Each TryGetValue overwrites it, with null when the key
            // is missing, so a missing key gives the default shown on its line.
            string ustr;
            args.TryGetValue("SWAP_CONTENT", out ustr);
            // SWAP_CONTENT and CLEAR_BUTTON stay visible unless they are exactly "HIDDEN".
            // NEWPEERSMODE and PALOOKUP below stay hidden unless they are exactly "TRUE".
            _idwViewModel.listboxitemSwapContentVisibility = (ustr ?? "") == "HIDDEN" ? Visibility.Collapsed : Visibility.Visible;

            args.TryGetValue("CLEAR_BUTTON", out ustr);
            _idwViewModel.buttonClearVisibility = (ustr ?? "") == "HIDDEN" ? Visibility.Collapsed : Visibility.Visible;

            args.TryGetValue("NEWPEERSMODE", out ustr);
            _idwViewModel.popupPeersModeVisibility = (ustr ?? "") == "TRUE" ? Visibility.Visible : Visibility.Collapsed;

            args.TryGetValue("PALOOKUP", out ustr);
            _idwViewModel.listboxitemPALookupVisibility = (ustr ?? "") == "TRUE" ? Visibility.Visible : Visibility.Collapsed;
        }
        /// <summary>
        /// Initialize TAItem list from JSON string
        /// </summary>
        /// <param name="jsonString">the JSON string</param>
        /// <returns>true if list not empty</returns>
        private bool InitListFromJson(string jsonString)
        {
            // A null result leaves the current list untouched and returns false. A non-null empty
            // result clears the list and also returns false.
            List<TAItem> ls = TAItem.ListFromJson(jsonString);
            if (ls == null)
            {
                return false;
            }

            _idwViewModel.LsTAItem.Clear();
            foreach (TAItem taitem in ls)
            {
                // Single-id mode strips the index flag, so the item gets no index template or swap
                // control, and the Right arrow will not open its sub list.
                if (this.IsSingleId)
                {
                    taitem.isindex = false;
                }

                // The swap control appears only on index items, and only while SWAP_CONTENT is not
                // hidden. SetArgs must run before a list is loaded for this to take effect.
                if (_idwViewModel.listboxitemSwapContentVisibility == Visibility.Visible && taitem.isindex)
                {
                    taitem.swapContentVisibility = Visibility.Visible;
                }
                else
                {
                    taitem.swapContentVisibility = Visibility.Collapsed;
                }

                _idwViewModel.LsTAItem.Add(taitem);
            }
            return _idwViewModel.LsTAItem.Count != 0;
        }
        // Set the Text in TypeAhead
        public void SetText(string text) 
        { 
            // The TextChanged handler runs during the Text assignment, so the flag is off only
            // while setting the text, and that text does not start a query.
            _textchangedeventAllowed = false;
            textboxTypeahead.Text = text;
            _textchangedeventAllowed = true;
        }
        #endregion

        #region textboxTypeahead operation; timer, mouse, keyboard, focus
        // handler of textbox changed event
        private void textboxTextChangedEventHandler(object sender,TextChangedEventArgs e)
        {
            if(!_textchangedeventAllowed)
            {
                return;
            }

            // Stopping before starting restarts the full 300 ms interval instead of keeping the
            // time already run.
            timerTextChanged.Stop(); 
            timerTextChanged.Start();
        }
        // onTimerTick for text changed timer
        private void OnTimerTickTextChanged(object sender, EventArgs e)
        {
            // A DispatcherTimer repeats, so stopping it makes each pause in typing produce only
            // one query.
            timerTextChanged.Stop();

            // Sends the current text and CIPAT. singleid keeps its false default here.
            var flag = new Flag {pattern=textboxTypeahead.Text, cipat=_cipat};
            var options = new Options {keyword="typeahead", flag=flag};
            var json=JsonConvert.SerializeObject(options);
            string retjson="";
            FdsXlc.FctCommand(json, ref retjson);
            // The popup opens only on a non-empty result. On an empty or null result the popup is
            // left as it was.
            if(InitListFromJson(retjson))
            {
                _idwViewModel.popupTypeaheadOpen = true;
            }
        }
        // select all text in text box when the text box is clicked, and return focus
        private void textboxPreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // The first click on an unfocused box only gives it focus and is marked handled. This
            // stops the click from placing the caret, so the select-all from
            // textboxGotKeyboardFocus remains.
            TextBox tb = e.Source as TextBox;
            if (!tb.IsKeyboardFocusWithin)
            {
                tb.Focus();
                e.Handled = true;
            }
        }
        // select all text in text box when the text box gets keyboard focus
        private void textboxGotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            TextBox tb = e.Source as TextBox;
            tb.SelectAll();
        }
        #endregion

        #region ux support codes
        // module-scope data
        private bool _textchangedeventAllowed = true; // this toggle is to control the activation of text changed event
        /// <summary>
        /// Created in the constructor and stopped or restarted only by the text handlers.
        /// </summary>
        private readonly DispatcherTimer timerTextChanged;
        private string _singleId = "";
        private string _cipat = "";

        /// <summary>
        /// Set by subListBoxLoaded to the most recently loaded sub list. The hover and keyboard
        /// handlers below act on whichever one that is.
        /// </summary>
        private ListBox sublistbox = null; // the sublistbox in the listbox when we got to select index members or peer constituents
        /// <summary>
        /// While true, gridPreviewKeyDown passes every key to sublistbox_PreviewKeyDown.
        /// </summary>
        private bool bInSubListBox = false; // mode toggle
        /// <summary>
        /// Static, so the size is captured once from the first index or equity sub list and shared
        /// by all instances. The static indexPopupPlacement reads it.
        /// </summary>
        private static Size sublistboxSize = new Size(0, 0);

        /// <summary>
        /// mouse down on the content is clicked
        /// </summary>
		private void listboxPreviewMouseDown(object sender, MouseButtonEventArgs args)
		{
            // A click inside the sub list is left to the sub list's own handler, so it does not
            // also add the hovered item.
            if (sublistbox != null && sublistbox.IsMouseOver)
            {
                return;
            }

            // TAItem is the item last hovered, set by listboxitemMouseMove. If nothing was hovered
            // there is nothing to add.
            if (_idwViewModel.TAItem == null)
            {
                return;
            }
            
            // On click, update the ddown text box and close the list box.
            _idwViewModel.popupTypeaheadOpen = false;
            _idwViewModel.popupLRUOpen = false;
            System.Action act = () =>
            {
                RaiseIDWEventArgs(new IDWEventArgs(IDWEventArgs.Operation.AddItem, _idwViewModel.TAItem, null));
            };
            // Raising the event is queued at Background priority, so it runs after the current
            // mouse event and the popup closing are processed.
            this.Dispatcher.BeginInvoke(DispatcherPriority.Background, act);
        }

        // This event fires when a click-selection is made in the sublist.
        private void sublistboxPreviewMouseDown(object sender, MouseButtonEventArgs args)
        {
            // The operation comes from the sub list item's Tag, which must hold an
            // IDWEventArgs.Operation. The item it applies to is the last hovered TAItem.
            IDWEventArgs.Operation op = (IDWEventArgs.Operation)((ListBoxItem)sender).Tag;

            _idwViewModel.popupTypeaheadOpen = false;
            _idwViewModel.popupLRUOpen = false;
            System.Action act = () =>
            {
                RaiseIDWEventArgs(new IDWEventArgs(op, _idwViewModel.TAItem, null));
            };
            this.Dispatcher.BeginInvoke(DispatcherPriority.Background, act);
        }

        /// <summary>
        /// listbox item get mouse hover
        /// </summary>
		private void listboxitemMouseMove(object sender, MouseEventArgs args)
		{
            // Hovering sets the current item that clicks, Return and the Right arrow act on.
            // Content that is not a TAItem sets it to null.
            _idwViewModel.TAItem = (sender as ListBoxItem).Content as TAItem;
        }

        /// <summary>
        /// text block got mouse hover
        /// </summary>
		private void textblockMouseMove(object sender, MouseEventArgs e)
		{
            // Hovering an item's text hides the sub list, and hovering the canvas shows it again.
            sublistbox.Visibility = Visibility.Collapsed;
        }

        /// <summary>
        /// canvas got mouse hover
        /// </summary>
		private void canvasMouseMove(object sender, MouseEventArgs e)
		{
            sublistbox.Visibility = Visibility.Visible;
        }

        /// <summary>
        /// Set the popup placement of the sublistbox
        /// </summary>
        /// <param name="nullPopupSize">sublistbox's size, is empty here</param>
        /// <param name="targetSize">the current listbox item</param>
        /// <param name="offset">the offset of the sublistbox</param> 
        private static CustomPopupPlacement[] indexPopupPlacement(Size nullPopupSize, Size targetSize, Point offset)
        {
            // WPF tries these candidates in order. The first puts the popup to the right of the
            // target, top-aligned. If it does not fit, the second puts it below, with its right
            // edge matching the target's, using the stored size instead of the passed one. For
            // example, a 200x20 target and a 150-wide sub list give offsets (200,0) and then
            // (50,20).
            CustomPopupPlacement pup1 = new CustomPopupPlacement(new Point(targetSize.Width, 0), PopupPrimaryAxis.Vertical);
            CustomPopupPlacement pup2 = new CustomPopupPlacement(new Point(targetSize.Width - sublistboxSize.Width, targetSize.Height), PopupPrimaryAxis.Vertical);
            return new CustomPopupPlacement[] { pup1, pup2 };
        }

        /// <summary>
        /// the sublistbox was loaded
        /// the popup placement is set here
        /// </summary>
        private void subListBoxLoaded(object sender, EventArgs e)
        {
            // Placement is set up only for index or equity items, and the callback is assigned
            // only once per popup.
            sublistbox = sender as ListBox;
            try
            {
                if ((sublistbox.DataContext as TAItem).isindex || (sublistbox.DataContext as TAItem).isequity)
                {
                    // This expects the ListBox to sit in a Border inside a Popup. Any other layout
                    // throws, the empty catch swallows it, and the popup keeps its default
                    // placement.
                    Popup parent = ((((sublistbox.Parent as Border).Parent) as Popup));
                    if(parent.CustomPopupPlacementCallback==null)
                    {
                        parent.CustomPopupPlacementCallback = indexPopupPlacement;
                    }

                    if (sublistboxSize.Width==0)
                    {
                        // Captured only while the stored width is still 0, so later sub lists do
                        // not change it.
                        sublistboxSize.Width=sublistbox.Width;
                        sublistboxSize.Height=sublistbox.Height;
                    }
                }
            }
            catch(Exception)
            { }       
        }
        #endregion

        #region keyboard navigation
        private void gridPreviewKeyDown(object sender, KeyEventArgs e)
        {            
            // Records an Up or Down move, so the finally block applies the new index and focuses
            // the list even when a branch returns early.
            bool bUpDown = false;

            // In sub list mode every key goes to the sub list handler, and the main list does not
            // move.
            if (bInSubListBox)
            {
                sublistbox_PreviewKeyDown(sender, e);
                return;
            }

            int count = _idwViewModel.LsTAItem.Count;
            if (count == 0)
            {
                return;
            }

            // Gives -1 when there is no current item, so the first Down moves to index 0.
            int currentIndex = _idwViewModel.LsTAItem.IndexOf(_idwViewModel.TAItem);
            try 
	        {	        
        		// && binds tighter than ||, so this means: the popup is open and holds focus, or
        		// the text box holds focus.
        		if (popupTypeahead.IsOpen && popupTypeahead.IsKeyboardFocusWithin || textboxTypeahead.IsKeyboardFocusWithin)
	            {
                    if (e.Key == System.Windows.Input.Key.Up || e.Key == System.Windows.Input.Key.Down)
                    {
                        bUpDown = true;
                        e.Handled = true;
                        if (e.Key == System.Windows.Input.Key.Down)
                        {
                            // Down steps forward and skips one disabled container. For example,
                            // from 0 with item 1 disabled the result is 2. At the last item it
                            // wraps to index 1, not 0.
                            if (currentIndex < count - 1)
                            {
                                currentIndex++;
                                if ((listboxTypeahead.ItemContainerGenerator.ContainerFromIndex(currentIndex) as ListBoxItem).IsEnabled == false)
                                {
                                    currentIndex++;
                                    return;
                                }
                            }
                            else
                            {                               
                                currentIndex = 1;
                                return;
                            }
                        }
                        else
                        {
                            // Up at index 1 or lower wraps to the last item. Otherwise it steps
                            // back, skipping one disabled container.
                            if (currentIndex <= 1)
                            {
                                currentIndex = count - 1;
                                return;
                            }
                            else 
                            {
                                currentIndex--;
                                if ((listboxTypeahead.ItemContainerGenerator.ContainerFromIndex(currentIndex) as ListBoxItem).IsEnabled == false)
                                {
                                    currentIndex--;
                                    return;
                                }
                            }
                        }
                    }
                }

                if (popupTypeahead.IsOpen && popupTypeahead.IsKeyboardFocusWithin)
                {
                    // Tab or Return in the open popup adds the current item. The event is queued
                    // so the popup closes first.
                    if (e.Key == System.Windows.Input.Key.Tab || e.Key == System.Windows.Input.Key.Return)
                    {
                        e.Handled = true;
                        _idwViewModel.popupTypeaheadOpen = false;

                        System.Action act = () =>
                        {
                            RaiseIDWEventArgs(new IDWEventArgs(IDWEventArgs.Operation.AddItem, _idwViewModel.TAItem, null));
                        };
                        this.Dispatcher.BeginInvoke(DispatcherPriority.Background, act);

                        return;
                    }

                }

                if (popupTypeahead.IsOpen && popupTypeahead.IsKeyboardFocusWithin)
                {
                    if (e.Key == System.Windows.Input.Key.Right)
                    {
                        // Right on an index item with a loaded sub list enters sub list mode with
                        // the first operation selected. Otherwise focus returns to the text box
                        // with the caret at the end.
                        if (_idwViewModel.TAItem.isindex && sublistbox != null)
                        {
                            e.Handled = true;
                            bInSubListBox = true;
                            sublistbox.Visibility = Visibility.Visible;
                            sublistbox.SelectedIndex = 0;
                            sublistbox.Focus();
                        }
                        else
                        {
                            e.Handled = true;
                            textboxTypeahead.Focus();
                            textboxTypeahead.ScrollToEnd();
                        }

                        return;
                    }
                }

                if (popupTypeahead.IsOpen && popupTypeahead.IsKeyboardFocusWithin)
                {
                    // Any other key pressed while the list has focus is consumed, and focus goes
                    // back to the text box, so later typing lands there.
                    if (e.Key != System.Windows.Input.Key.Up && e.Key != System.Windows.Input.Key.Down)
                    {
                        e.Handled = true;
                        textboxTypeahead.Focus();
                        textboxTypeahead.ScrollToEnd();
                    }
                }
	        }
	        finally
	        {
                if (bUpDown)
                {
                    // Runs on every exit path, including the early returns in the Up and Down
                    // branches.
                    listboxTypeahead.SelectedIndex = currentIndex;
                    listboxTypeahead.Focus();	
                }		        
	        }
        }

        /// <summary>
        /// The sub list is treated as exactly three entries. Their indexes 0 to 2 map to AddItem,
        /// AddContent and SwapContent.
        /// </summary>
        private void sublistbox_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (sublistbox != null)
            {
                if ((e.Key == System.Windows.Input.Key.Down || e.Key == System.Windows.Input.Key.Up || e.Key == System.Windows.Input.Key.Return))
                {
                    int currentIndex = sublistbox.SelectedIndex;
                    if (e.Key == System.Windows.Input.Key.Return)
                    {
                        // Return leaves sub list mode and queues the operation for the selected
                        // entry. For example, index 2 raises SwapContent for the current item.
                        bInSubListBox = false;
                        e.Handled = true;
                        _idwViewModel.popupTypeaheadOpen = false;

                        IDWEventArgs.Operation op = (IDWEventArgs.Operation)currentIndex;
                        System.Action act = () =>
                        {
                            RaiseIDWEventArgs(new IDWEventArgs(op, _idwViewModel.TAItem, null));
                        };
                        this.Dispatcher.BeginInvoke(DispatcherPriority.Background, act);
                    }

                    if (e.Key == System.Windows.Input.Key.Down)
                    {
                        // Down from 2 wraps to 0, and the else branch makes Up from 0 wrap to 2.
                        if (currentIndex < 2)
                        {
                            currentIndex++;
                        }
                        else
                        {
                            currentIndex = 0;
                        }
                    }
                    else
                    {
                        if (currentIndex == 0)
                        {
                            currentIndex = 2;
                        }
                        else
                        {
                            currentIndex--;
                        }
                    }

                    sublistbox.SelectedIndex = currentIndex;
                    sublistbox.Focus();
                    e.Handled = true;
                }
                else
                {
                    // Any other key clears and hides the sub list and leaves sub list mode. The
                    // key is not marked handled.
                    sublistbox.UnselectAll();
                    sublistbox.Visibility = Visibility.Collapsed;
                    bInSubListBox = false;
                }
            }
        }
        #endregion

        #region toggles operation; keep only one toggle checked
        // unchecked both toggles
        private void wndPreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            // A window click closes the toggles the same way deactivation does.
            UncheckPopupToggles();           
        }

        // unchecked both toggles
        private void wndDeactivated(object sender, EventArgs e)
        {
            UncheckPopupToggles();           
        }

        // unchecked both toggles
        private void UncheckPopupToggles()
        {
            // A toggle stays checked only when the pointer is over that toggle's button or its
            // list. A click on the button itself is left to the button's own toggling.
            if (!this.buttonLRU.IsMouseOver && !this.listboxLRU.IsMouseOver)
            {
                this.buttonLRU.IsChecked = false;
            }

            if (!this.buttonTools.IsMouseOver && !this.listboxTools.IsMouseOver)
            {
                this.buttonTools.IsChecked = false;
            }
        }
        #endregion	
        
        #region LRU
        private void buttonLRUChecked(object sender, RoutedEventArgs e)
        {
            // Only CIPAT is set. pattern stays empty and singleid stays false.
            var flag = new Flag {cipat=_cipat};
            var options = new Options {keyword="lru", flag=flag};
            var json=JsonConvert.SerializeObject(options);
            string retjson="";
            FdsXlc.FctCommand(json, ref retjson);
            // Recent items replace whatever the typeahead loaded into the shared list. A null
            // reply leaves the list as it was.
            InitListFromJson(retjson);
        }
        #endregion

        #region Lookup
        // Handler for Lookup Buttons in toolbar and Tools buttons in toolbox
        private void OnLookup(Flag flag, eLookupMode lookupmode)
        {
            // The host window's handle is sent as hwnd in the lookup command.
            var hwnd4main = new WindowInteropHelper(Window.GetWindow(this)).Handle;
            var options = new Options { keyword = "lookup", flag = flag, hwnd = hwnd4main };
            var json = JsonConvert.SerializeObject(options);
            string retjson = "";
            FdsXlc.FctCommand(json, ref retjson);
            // Nothing is raised when the lookup returns null or an empty list.
            if (InitListFromJson(retjson))
            {
                switch (lookupmode)
                {
                    default:
                        break;
                    case eLookupMode.Identifier:
                        {
                            // overload specific behavior - if result is a single item, replace the current report id
                            if (_idwViewModel.LsTAItem.Count == 1)
                            {
                                _idwViewModel.TAItem = _idwViewModel.LsTAItem[0];

                                RaiseIDWEventArgs(new IDWEventArgs(_idwViewModel.TAItem.isindex ? IDWEventArgs.Operation.SwapContent : IDWEventArgs.Operation.AddItem, _idwViewModel.TAItem, null));
                            }
                            else
                            {
                                var lstaitem = new List<TAItem>(_idwViewModel.LsTAItem);
                                RaiseIDWEventArgs(new IDWEventArgs(IDWEventArgs.Operation.AddList, null, lstaitem));
                            }
                        }
                        break;
                    case eLookupMode.Series:
                        {
                            // Single-id mode sends only the first result. Otherwise all results go
                            // out as a copied list.
                            if (IsSingleId)
                            {
                                _idwViewModel.TAItem = _idwViewModel.LsTAItem[0];

                                RaiseIDWEventArgs(new IDWEventArgs(IDWEventArgs.Operation.AddItem, _idwViewModel.TAItem, null));
                            }
                            else
                            {
                                var lstaitem = new List<TAItem>(_idwViewModel.LsTAItem);
                                RaiseIDWEventArgs(new IDWEventArgs(IDWEventArgs.Operation.AddList, null, lstaitem));
                            }
                        }
                        break;
                    case eLookupMode.IndexList:
                        {
                            // IndexList and PA use only the first result, as AddContent and
                            // SwapContent respectively.
                            _idwViewModel.TAItem = _idwViewModel.LsTAItem[0];

                            RaiseIDWEventArgs(new IDWEventArgs(IDWEventArgs.Operation.AddContent, _idwViewModel.TAItem, null));
                        }
                        break;
                    case eLookupMode.PA:
                        {
                            _idwViewModel.TAItem = _idwViewModel.LsTAItem[0];
                            RaiseIDWEventArgs(new IDWEventArgs(IDWEventArgs.Operation.SwapContent, _idwViewModel.TAItem, null));                           
                           }
                        break;
                }
            }
        }

        // Handler for Lookup Buttons in toolbar
        private void buttonLookupClick(object sender, RoutedEventArgs e)
        {
            // The toolbar button runs the same lookup as the Identifier entry in the tools list.
            var flag = new Flag { pattern = "id", cipat = _cipat, singleid = IsSingleId };

            OnLookup(flag, eLookupMode.Identifier);
        }

        // Handler for Tools Buttons in toolbox
        private void listboxToolsSelected(object sender, RoutedEventArgs e)
        {
            var tag = (sender as ListBoxItem).Tag;

            // The Tag must hold an eLookupMode, or this cast throws.
            eLookupMode eMode = (eLookupMode)tag;
            _idwViewModel.popupToolsOpen = false;

            System.Action act = () =>
            {
                // Clearing the selection lets the same tool fire its Selected event again the next
                // time it is chosen.
                listboxTools.UnselectAll();
                switch (eMode)
                {
                    default:
                        break;
                    case eLookupMode.Identifier:
                        {
                            var flag = new Flag { pattern = "id", cipat = _cipat, singleid = IsSingleId };

                            OnLookup(flag, eLookupMode.Identifier);
                        }
                        break;
                    case eLookupMode.Series:
                        {
                            // The Series lookup differs from Identifier only in its pattern and in
                            // how OnLookup raises the results.
                            var flag = new Flag { pattern = "series", cipat = _cipat, singleid = IsSingleId };

                            OnLookup(flag, eLookupMode.Series);
                        }
                        break;
                    case eLookupMode.IndexList:
                        {
                            // IndexList and PA override CIPAT with fixed values and force singleid
                            // to true, whatever SetArgs set.
                            var flag = new Flag { pattern = "id", cipat = "P", singleid = true };
                            OnLookup(flag, eLookupMode.IndexList);
                        }
                        break;
                    case eLookupMode.PA:
                        {
                            var flag = new Flag { pattern = "pa", cipat = "Q", singleid = true };
                            OnLookup(flag, eLookupMode.PA);
                        }
                        break;
                }
            };
            this.Dispatcher.BeginInvoke(DispatcherPriority.Background, act);
        }
        #endregion

        #region ClearAll
        private void buttonClearClick(object sender, RoutedEventArgs e)
        {
            // ClearAll carries no items. RaiseIDWEventArgs still clears the text and, with a
            // listener attached, sends "addinlru" with a flag that serializes to an empty object.
            RaiseIDWEventArgs(new IDWEventArgs(IDWEventArgs.Operation.ClearAll, null, null));
        }
        #endregion

	}
}
