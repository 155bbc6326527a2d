using System;
using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    /// Can easily create a menu structure
    /// </summary>
    public class MenuGenerator
    {
        /// <summary>
        /// Constructor
        /// </summary>
        public MenuGenerator()
        {
            // The root stays at the bottom of the depth stack, and CloseSubmenu never pops it.
            _root.MenuName = "root";
            _depth.Push(_root);
        }

        #region Accessors

        public Submenu Root { get { return _root; } }
        public Dictionary<String, object> Args { get { return _args; } }

        #endregion

        /// <summary>
        /// Opens a submenu with text being the menu name and displayText being what will be displayed if it is different
        /// </summary>
        public void OpenSubmenu(String text, String displayText)
        {
            OpenSubmenu(text, displayText, false);
        }

        public void OpenSubmenu(String menuName, String displayText, bool IsToggleGroup)
        {
            ISubMenu newMenu;
            if (IsToggleGroup)
                newMenu = new ToggleGroup();
            else
                newMenu = new Submenu();

            newMenu.MenuName = menuName;
            newMenu.DisplayText = displayText;

            // Only plain submenus may contain submenus, so a toggle group cannot nest one.
            if (_depth.Peek() is ToggleGroup)
                throw new InvalidOperationException("Toggle groups can only have leaves and separators as children");

            (_depth.Peek() as Submenu).Children.Add(newMenu);
            _depth.Push(newMenu);
        }

        /// <summary>
        /// Closes an open submenu
        /// </summary>
        public void CloseSubmenu()
        {
            if (_depth.Count == 1)
                throw new InvalidOperationException("No submenus left to close");
            _depth.Pop();
        }

        /// <summary>
        /// Adds menu entry
        /// </summary>
        public void AddEntry(IMenuEntry menuEntry)
        {
            // Entries go into whichever submenu is currently open, including a toggle group.
            ISubMenu topMenu = _depth.Peek();
            topMenu.Children.Add(menuEntry);

            HandleToggleGroup(topMenu, menuEntry);
        }

        /// <summary>
        /// Adds a separator
        /// </summary>
        public void AddSeparator()
        {
            _depth.Peek().Children.Add(new MenuSeparator());
        }

        protected Stack<ISubMenu> _depth = new Stack<ISubMenu>();
        private Submenu _root = new Submenu();
        private Dictionary<String, Object> _args = new Dictionary<String, Object>();

        private void HandleToggleGroup(ISubMenu parent, IMenuEntry menuEntry)
        {
            // Every child of a toggle group is made toggleable, and only a toggleable entry may
            // start as on.
            menuEntry.IsToggleable = (menuEntry.IsToggleable == ToggleType.CanToggle || parent is ToggleGroup)
                                     ? ToggleType.CanToggle : ToggleType.CannotToggle;

            menuEntry.ToggleByDefault = (menuEntry.ToggleByDefault == IsToggled.On &&
                                         menuEntry.IsToggleable == ToggleType.CanToggle)
                                        ? IsToggled.On : IsToggled.Off;

            //in a toggle group only the latest entry toggled on stays toggled
            if (parent is ToggleGroup && menuEntry.ToggleByDefault == IsToggled.On)
            {
                var toggleGroup = (parent as ToggleGroup);

                //untoggle the last selected
                if (toggleGroup.ToggleIndex >= 0)
                    (toggleGroup.Children[toggleGroup.ToggleIndex] as MenuEntry).ToggleByDefault = IsToggled.Off;

                // The new entry is already appended, so its index is Count - 1.
                toggleGroup.ToggleIndex = parent.Children.Count - 1;
            }
        }
    }


    /// <summary>
    /// Info used by MenuGenerator
    /// </summary>
    /// <remarks>This class should not be used outside of that class</remarks>
    public class Submenu : ISubMenu
    {
        public String MenuName { get; set; }
        public String DisplayText { get; set; }
        public List<IMenuNode> Children { get; set; }

        /// <summary>
        /// Constructor
        /// </summary>
        public Submenu()
        {
            Children = new List<IMenuNode>();
        }
    }

    /// <summary>
    /// Submenu where only 1 or fewer children can be selected at once
    /// </summary>
    public class ToggleGroup : ISubMenu
    {
        public String MenuName { get; set; }
        public String DisplayText { get; set; }
        public List<IMenuNode> Children { get; set; }

        /// <summary>
        /// -1 means no child is toggled on.
        /// </summary>
        public int ToggleIndex
        {
            get { return _toggleIndex; }
            set { _toggleIndex = value; }
        }
        private int _toggleIndex = -1;

        /// <summary>
        /// Constructor
        /// </summary>
        public ToggleGroup()
        {
            Children = new List<IMenuNode>();
        }
    }

    /// <summary>
    /// Defines a separator. Makes it easier to find one when reading through the menu than left to check for an empty item.
    /// Used by MenuGenerator, so do not use.
    /// </summary>
    public sealed class MenuSeparator : IMenuNode
    {
    }

    /// <summary>
    /// Defines a menu entry, used by MenuGenerator so do not use.
    /// </summary>
    public sealed class MenuEntry : IMenuEntry
    {
        /// <summary>
        /// Constructor
        /// </summary>
        public MenuEntry(String menuName, String displayText,
                         Action<FDSChartMenuInfo> clickAction)
            : this(menuName, displayText, clickAction, ToggleType.CannotToggle, IsToggled.Off)
        { }

        /// <summary>
        /// Constructor
        /// </summary>
        public MenuEntry(String menuName, String displayText,
                         Action<FDSChartMenuInfo> clickAction, ToggleType isToggleable,
                         IsToggled toggleByDefault, object tag)
            : this(menuName, displayText, clickAction, isToggleable, toggleByDefault)
        {
            // Tag carries caller data to whatever builds the menu.
            Tag = tag;
        }

        /// <summary>
        /// Constructor
        /// </summary>
        public MenuEntry(String menuName, String displayText,
                         Action<FDSChartMenuInfo> clickAction, ToggleType isToggleable,
                         IsToggled toggleByDefault)
        {
            MenuName = menuName;
            DisplayText = displayText;
            ClickAction = clickAction;
            IsToggleable = isToggleable;
            ToggleByDefault = toggleByDefault;
        }

        public String MenuName { get; set; }
        public String DisplayText { get; set; }
        public Action<FDSChartMenuInfo> ClickAction { get; set; }
        public ToggleType IsToggleable { get; set; }
        public IsToggled ToggleByDefault { get; set; }

        public object Tag
        {
            get { return _tag; }
            set { _tag = value; }
        }

        private object _tag;
    }
}
