/*
 * Maps each final key combination to its hotkey command, and keeps a separate ordered list for
 * display that also holds separators. Commands should be added through RegisterCommand so both
 * collections stay in step. Check CanExecuteHotkey before calling Execute, because Execute indexes
 * the dictionary directly and an unknown key only ends in the logged catch.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using EvtaTra.Utilities;
using BelreVo.SDM.WPF.Utilities;

namespace BelreVo.SDM.WPF.Model.General
{
    /// <summary>
    /// A dictionary of Key Combinations and their associated Commands 
    /// that implement <see cref="ICommand"/>
    /// </summary>
    public class HotkeyCommandCollection : Dictionary<Keys, HotkeyCommand>
    {
        /// <summary>
        /// Keeps the order of registration, with commands and separators mixed, for menus or help
        /// lists.
        /// </summary>
        public readonly List<object> DisplayCollection = new List<object>();

        public void RegisterCommand(HotkeyCommand hotkeyCommand)
        {
            // The first command for a key wins; a later duplicate is logged and added to neither
            // collection.
            if (ContainsKey(hotkeyCommand.FinalKeyCombination))
            {
                Logger.LogWarning("Hot Key already exists: " + hotkeyCommand.HotkeyDescription);
                return;
            }

            Add(hotkeyCommand.FinalKeyCombination, hotkeyCommand);
            DisplayCollection.Add(hotkeyCommand);
        }

        public void AddSeperator(HotkeyCommandSeperator seperator)
        {
            DisplayCollection.Add(seperator);
        }

        public bool CanExecuteHotkey(Keys keys)
        {
            // The command is queried with a null parameter, which matches how Execute runs it.
            return ContainsKey(keys) && this[keys].Command.CanExecute(null);
        }

        public void Execute(Keys keys)
        {
            try
            {
                Logger.LogDebug("Trying to execute Hot Key command: " + this[keys].HotkeyDescription);
                this[keys].Command.Execute(null);
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to execute Hot Key command with keys: " + keys.ToString(), e);
                return;
            }
        }
    }
}
