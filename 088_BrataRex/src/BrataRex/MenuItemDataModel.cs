using System;
using System.Windows.Input;

namespace BrataRex
{
    public class MenuItemDataModel
    {
        /// <summary>
        /// Gets or sets the MainButtonHeader property - The main button name.  Required for all menu item groups.
        /// </summary>
        public string MainButtonHeader { get; set; }

        /// <summary>
        /// Gets or sets the Header property - The item name.
        /// </summary>
        public string Header { get; set; }

        /// <summary>
        /// Gets or sets the Tag property - Represents a unique identifier/label for the element in the tree.  NEW type that is NOT a linear index.
        /// </summary>
        public string Tag { get; set; }

        /// <summary>
        /// Gets or sets the commmand property - The delegate to invoke when this item is clicked.
        /// </summary>
        public ICommand Command { get; set; }

        /// <summary>
        /// Gets or sets the IconUri property - The uri that points to this item's menu icon.
        /// </summary>
        public string IconUri { get; set; }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="mainButtonHeader">The main header name that patches the MainButton item header name as defined in UIObject - Required</param>
        /// <param name="header">Sub-button name - Required</param>
        /// <param name="tag">The uniq tag need for this button - Required</param>
        /// <param name="command">The command to run</param>
        /// <param name="iconUri">The icon uri for the menu item - Optional</param>
        public MenuItemDataModel(string mainButtonHeader, string header, string tag, ICommand command, string iconUri = "")
        {
            // Whitespace-only values count as missing, and ArgumentNullException is thrown for
            // them too.
            if (string.IsNullOrWhiteSpace(mainButtonHeader))
            {
                throw new ArgumentNullException(nameof(mainButtonHeader));
            }

            if (string.IsNullOrWhiteSpace(header))
            {
                throw new ArgumentNullException(nameof(header));
            }

            if (string.IsNullOrWhiteSpace(tag))
            {
                throw new ArgumentNullException(nameof(tag));
            }

            MainButtonHeader = mainButtonHeader;
            Header = header;
            Tag = tag;
            // Command is required; only the icon is optional.
            Command = command ?? throw new ArgumentNullException(nameof(command));

            // A blank icon leaves IconUri null rather than storing an empty or whitespace string.
            if (!string.IsNullOrWhiteSpace(iconUri))
            {
                IconUri = iconUri;
            }
        }
    }
}
