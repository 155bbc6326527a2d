using System;
using System.Windows.Input;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Detail.ViewModels
{
    /// <summary>View model for edit menu options.</summary>
    public class EditMenuOption : ViewModelBase
    {
        /// <summary>Construction initializing the edit menu option sequence.</summary>
        /// <param name="description">menu entry description.</param>
        /// <param name="command">menu entry executing.</param>
        public EditMenuOption(string description, ICommand command)
        {
            // Both are plain auto-properties without change notification, so later assignments do
            // not refresh bound menu items.
            Description = description;
            CommandToExecute = command;
        }
    
        /// <summary>Menu entry description.</summary>
        public String Description { get; set; }
        
        /// <summary>Menu entry command.</summary>
        public ICommand CommandToExecute { get; set; }
    }
}
