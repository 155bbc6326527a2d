// The program's context menu model (assembly ContextMenu), written from its callers: a menu of
// buttons, submenus and separators that the browser and its toolbar fill, and that a component's
// host may augment through the menu interfaces of BelreVo.Interop.MelsaTor.
using System;
using System.Collections;
using System.Collections.Generic;
using BelreVo.Interop.MelsaTor;

namespace BelreVo.ContextMenuModel
{
    /// <summary>
    /// A menu: its entries in order, each a <see cref="Button"/>, a submenu or a <see cref="Separator"/>.
    /// </summary>
    public class Menu : BelreVo.Interop.MelsaTor.Menu, IMenuItem
    {
        private readonly List<IMenuItem> _items = new List<IMenuItem>();

        public Menu() : this(string.Empty)
        {
        }

        public Menu(string caption)
        {
            Caption = caption;
        }

        public string Caption { get; }

        public IReadOnlyList<IMenuItem> Items => _items;

        /// <summary>
        /// Raised when the menu is closed, whether or not an entry was clicked.
        /// </summary>
        public event _IMenuEvents_OnCloseEventHandler OnClose;

        public Button ManagedAddButton(string name)
        {
            return ManagedInsertButton(_items.Count, name);
        }

        public Menu ManagedAddMenu(string name)
        {
            return ManagedInsertMenu(_items.Count, name);
        }

        public Button ManagedInsertButton(int index, string name)
        {
            var button = new Button(name);
            _items.Insert(index, button);
            return button;
        }

        public Menu ManagedInsertMenu(int index, string name)
        {
            var menu = new Menu(name);
            _items.Insert(index, menu);
            return menu;
        }

        public void AddSeparator()
        {
            InsertSeparator(_items.Count);
        }

        public void InsertSeparator(int index)
        {
            _items.Insert(index, new Separator());
        }

        public BelreVo.Interop.MelsaTor.Button AddButton(string name) => ManagedAddButton(name);

        public BelreVo.Interop.MelsaTor.Menu AddMenu(string name) => ManagedAddMenu(name);

        public BelreVo.Interop.MelsaTor.Button InsertButton(int index, string name) => ManagedInsertButton(index, name);

        public BelreVo.Interop.MelsaTor.Menu InsertNewMenu(int index, string name) => ManagedInsertMenu(index, name);

        public void Close()
        {
            OnClose?.Invoke();
        }

        public string GetCaption() => Caption;

        public IEnumerator GetEnumerator() => _items.GetEnumerator();
    }

    /// <summary>
    /// An entry that runs its handlers when clicked, if it is enabled.
    /// </summary>
    public class Button : BelreVo.Interop.MelsaTor.Button, IMenuItem
    {
        public Button(string caption)
        {
            Caption = caption;
        }

        public string Caption { get; }

        public bool Enabled { get; set; } = true;

        /// <summary>
        /// Handlers of the program's own code.
        /// </summary>
        public event Action ManagedOnClick;

        /// <summary>
        /// Handlers connected through the menu interfaces.
        /// </summary>
        public event _IButtonEvents_OnClickEventHandler OnClick;

        public void Click()
        {
            if (!Enabled)
                return;
            ManagedOnClick?.Invoke();
            OnClick?.Invoke();
        }

        public string GetCaption() => Caption;
    }

    /// <summary>
    /// A line between groups of entries.
    /// </summary>
    public class Separator : IMenuItem
    {
        public string GetCaption() => string.Empty;
    }
}
