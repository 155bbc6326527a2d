using System;
using System.Windows.Input;
using DMUtilities;
using BelreVo.SDM.WPF.ViewModels.Specialized;
using EvtaTra.Utilities;

namespace BelreVo.SDM.WPF.ViewModels.ContextMenu
{
    /// <summary>
    /// A non-generic base class, so that a menu can hold items with different parameter types and
    /// separators in one collection.
    /// </summary>
    public abstract class ContextMenuItemViewModel : ViewModelBase
    {
        protected readonly ContextMenuViewModel Menu;
        public abstract string Title { get; }
        public abstract ICommand Command { get; }

        protected ContextMenuItemViewModel(ContextMenuViewModel menu)
        {
            Menu = menu;
        }

        public override string ToString()
        {
            return Title;
        }
    }

    /// <summary>
    /// This is not REALLY a context menu item, but it is a placeholder so you can have a menu item serperator. It 
    /// has no title or command, so thus it isn't very useful. It should look like a menu item seperator when WPF renders
    /// it.
    /// </summary>
    public class ContextMenuSeperator : ContextMenuItemViewModel
    {
        public ContextMenuSeperator(ContextMenuViewModel menu) : base(menu)
        {

        }

        public override string Title
        {
            get { return ""; }
        }

        public override ICommand Command
        {
            get
            {
                return new RelayCommand(o => { return; }, o => { return true; });
            }
        }
    }

    /// <summary>
    /// T must be a reference type so that "as T" yields null for a parameter of the wrong type
    /// instead of throwing.
    /// </summary>
    public abstract class ContextMenuItemViewModel<T> : ContextMenuItemViewModel where T:class
    {
        /// <summary>
        /// This is the only method you need to override to have a functioning implementation of 
        /// a ContextMenuItemViewModel. It gets called with the selected element from the TreeView.
        /// </summary>
        protected abstract void ExecuteCommandImpl(T parameter);

        protected ContextMenuItemViewModel(ContextMenuViewModel menu) : base(menu)
        {
        }

        protected SdmWindowViewModel SdmWindowViewModel
        {
            get { return Menu.SdmWindowViewModel; }
        }

        public override ICommand Command
        {
            get
            {
                return new RelayCommand(ExecuteCommand, CanExecute);
            }
        }

        /// <summary>
        /// Exceptions are logged and swallowed, so a failing action never reaches the WPF command
        /// pipeline.
        /// </summary>
        protected void ExecuteCommand(object parameter)
        {
            try
            {
                var val = parameter as T;
                ExecuteCommandImpl(val);
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to execute command for context menu item: " + Title, e);
            }
        }

        /// <summary>
        /// An exception here disables the item instead of propagating.
        /// </summary>
        protected bool CanExecute(object parameter)
        {
            try
            {
                var val = parameter as T;
                return CanExecuteCommandImpl(val);
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to check CanExectue for context menu item: " + Title, e);
                return false;
            }
        }

        protected virtual bool CanExecuteCommandImpl(T parameter)
        {
            return true;
        }
    }
}
