/*
 * An editable combo box in the toolbar that shows the browser's current address and navigates with
 * it. AddressChanged events from the browser overwrite the text. Pressing Enter loads the typed
 * text and appends it to the drop-down history. Choosing an entry loads it only while the list is
 * open, and open/closed state is tracked for exactly that check.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using BelreVo.Platform.ApplicationInterface;
using BelreVo.Platform.Browser.Toolbar;

namespace BelreVo.Platform.Browser.Toolbar
{
    /// <summary>
    /// Interaction logic for AddressBar.xaml
    /// </summary>
    public partial class AddressBar : ComboBox, IToolbarComponent
    {
        private readonly BrowserWindow browser;
        /// <summary>
        /// Set true by DropDownOpened and false by DropDownClosed; OnUrlSelection uses it to ignore
        /// selection changes made while the list is closed.
        /// </summary>
        private bool dropDownOpen;

        public AddressBar(BrowserWindow b)
        {
            InitializeComponent();
            dropDownOpen = false;
            DropDownOpened += addressBar_DropDownOpened;
            DropDownClosed += addressBar_DropDownClosed;

            browser = b;
            // With a null browser no address updates arrive, and the text changes only by user
            // input.
            if (browser != null)
            {
                browser.AddressChanged += OnAddressChange;

            }

            Properties = new AddressBarProperties(this);
        }

        public string ID { get; set; }

        public ComponentProperties Properties { get; private set; }

        public void OnAddressChange(string address)
        {
            Text = address;
        }

        private void addressBar_DropDownOpened(object sender, EventArgs e)
        {
            dropDownOpen = true;
        }

        private void addressBar_DropDownClosed(object sender, EventArgs e)
        {
            dropDownOpen = false;
        }

        private void OnUrlSelection(object sender, SelectionChangedEventArgs e)
        {
            // Only a change that adds exactly one item while the list is open triggers navigation.
            if (dropDownOpen && (e.AddedItems.Count == 1))
            {
                browser.LoadUrl(e.AddedItems[0].ToString(), "", "");
            }
        }

        private void OnAddressBarKeyDown(object sender, KeyEventArgs e)
        {
            // Handle the enter key and ctrl key press.
            if (e.Key == Key.Return)
            {
                if ((Keyboard.Modifiers & ModifierKeys.Control) > 0)
                {
                    // Append with "www." and ".com".
                    Text = "www." + Text + ".com";
                }

                var url = Text;
                // The address is appended even if it is already listed, so pressing Enter
                // repeatedly on the same address adds duplicates.
                Items.Add(url);
                browser.LoadUrl(url, "", "");
            }
        }      
    }
}
