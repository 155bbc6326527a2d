using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.General
{
    // Defines whether a menu entry is togglable or not
    public enum ToggleType
    {
        /// <summary>
        /// CanToggle is 0 and therefore the default value of an uninitialised field.
        /// </summary>
        CanToggle = 0,
        CannotToggle = 1
    }

    //is the menu initially toggled
    public enum IsToggled
    {
        /// <summary>
        /// On is 0, so an unset ToggleByDefault reads as toggled on.
        /// </summary>
        On = 0,
        Off = 1
    }

    /// <summary>
    /// An entry that corresponds to a command it may or may not have associated data
    /// </summary>
    // Any node of a menu: an entry, a submenu or a separator
    public interface IMenuNode
    {
    }

    public interface IMenuEntry :IMenuNode
    {
        /// <summary>
        /// Identifies the command, while DisplayText holds the text the user sees.
        /// </summary>
        string                      MenuName { get; set; }
        string                      DisplayText { get; set; }


        ToggleType                  IsToggleable { get; set; }


        IsToggled                   ToggleByDefault { get; set; }

    }

    /// <summary>
    /// A submenu is a group of menus in the CHOOSE command before the object level
    /// </summary>
    public interface ISubMenu : IMenuNode
    {
        string                      MenuName { get; set; }
        string                      DisplayText { get; set; }

        /// <summary>
        /// Holds either entries or nested submenus, which lets menus nest to any depth.
        /// </summary>
        List<IMenuNode>             Children { get; set; }
    }
}
