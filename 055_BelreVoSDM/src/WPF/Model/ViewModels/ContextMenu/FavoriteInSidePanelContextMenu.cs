/*
 * Builds the right-click menu for favorites in the side panel. Each entry is a private nested
 * command class. Each class declares the parameter type it works on and enables itself in
 * CanExecuteCommandImpl. It then passes the work either to the favorite node itself or to commands
 * on the window view model from GetTopSdmWindowViewModel. The constructor adds every item once,
 * with separators between the groups. Add New Folder is the only item typed on object; it falls
 * back to the favorites root when it gets no directory.
 */
using EvtaTra.Utilities;
using BelreVo.SDM.WPF.ViewModels.ContextMenu;
using BelreVo.SDM.WPF.ViewModels.Favorites;
using SDMUtilities.Models;
using SDMUtilities.Utilities;
using ContextMenuSeparator = BelreVo.SDM.WPF.ViewModels.ContextMenu.ContextMenuSeperator;

namespace BelreVo.SDM.WPF.Model.ViewModels.ContextMenu
{
    public class FavoriteInSidePanelContextMenu : ContextMenuViewModel
    {
        /// <summary>
        /// The sequence of Add calls sets the grouping: open actions, then expand/collapse, then
        /// the edit/clipboard actions, then folder creation, with a separator after each of the
        /// first three groups.
        /// </summary>
        public FavoriteInSidePanelContextMenu()
        {
            Add(new FavoriteOpenInNewTab(this));
            Add(new FavoriteOpenInNewWindow(this));
            Add(new ContextMenuSeparator(this));

            Add(new FavoriteCollapseAll(this));
            Add(new FavoriteExpandAll(this));
            Add(new ContextMenuSeparator(this));

            Add(new FavoriteEdit(this));
            Add(new FavoriteCut(this));
            Add(new FavoriteCopy(this));
            Add(new FavoritePaste(this));
            Add(new FavoriteDelete(this));
            Add(new ContextMenuSeparator(this));

            Add(new FavoriteAddNewFolder(this));
        }

        #region private classes

        /// <summary>
        /// Enabled for any non-null directory, whether or not it is currently expanded.
        /// </summary>
        private class FavoriteExpandAll : ContextMenuItemViewModel<FavoriteDirectory>
        {
            public FavoriteExpandAll(ContextMenuViewModel menu) : base(menu)
            {
            }

            public override string Title => "Expand all";

            protected override void ExecuteCommandImpl(FavoriteDirectory parameter)
            {
                parameter.ExpandAll();
            }

            protected override bool CanExecuteCommandImpl(FavoriteDirectory parameter)
            {
                return parameter != null;
            }
        }

        private class FavoriteCollapseAll : ContextMenuItemViewModel<FavoriteDirectory>
        {
            public FavoriteCollapseAll(ContextMenuViewModel menu) : base(menu)
            {
            }

            public override string Title => "Collapse all";

            protected override void ExecuteCommandImpl(FavoriteDirectory parameter)
            {
                parameter.CollapseAll();
            }

            protected override bool CanExecuteCommandImpl(FavoriteDirectory parameter)
            {
                // Unlike Expand all, this also needs the directory itself to be expanded, so a
                // collapsed directory shows the item disabled even if its children are expanded.
                return parameter != null && parameter.IsExpanded;
            }
        }

        private class FavoriteAddNewFolder : ContextMenuItemViewModel<object>
        {
            public FavoriteAddNewFolder(ContextMenuViewModel menu) : base(menu)
            {
            }

            public override string Title => "Add New Folder";

            protected override void ExecuteCommandImpl(object parameter)
            {
                // Any parameter that is not a FavoriteDirectory, including null or a plain entry,
                // makes the new folder go under the root favorites view model, not under the
                // clicked node's parent.
                var targetDir = parameter as FavoriteDirectory ?? AppEnvironment.Instance.FavoriteViewModel;

                // When there is no root either, only a warning is written; no usage event is
                // logged and nothing is created.
                if (targetDir == null)
                {
                    Logger.LogWarning("Target directory is null");
                    return;
                }
                // The usage event is recorded before the folder is added, so it is counted even if
                // AddSubDirectory then fails.
                UsageLogger.Log(SdmUsageEvent.SidePanelAddNewFolder);
                targetDir.AddSubDirectory(FavoriteDirectory.GetNewDirectory(targetDir, true));
            }

            protected override bool CanExecuteCommandImpl(object parameter)
            {
                // Always enabled, even for a null parameter, because ExecuteCommandImpl has the
                // root fallback.
                return true;
            }
        }

        private class FavoriteDelete : ContextMenuItemViewModel<FavoriteTreeNode>
        {
            public FavoriteDelete(ContextMenuViewModel menu) : base(menu)
            {
            }

            public override string Title => "Delete";

            protected override void ExecuteCommandImpl(FavoriteTreeNode parameter)
            {
                parameter.Delete();
            }

            protected override bool CanExecuteCommandImpl(FavoriteTreeNode parameter)
            {
                // Delete, Cut and Edit accept any tree node, so they apply to both folders and
                // entries.
                return parameter != null;
            }
        }

        private class FavoritePaste : ContextMenuItemViewModel<FavoriteDirectory>
        {
            public FavoritePaste(ContextMenuViewModel menu) : base(menu)
            {
            }

            public override string Title => "Paste";

            protected override void ExecuteCommandImpl(FavoriteDirectory parameter)
            {
                parameter.Paste();
            }

            protected override bool CanExecuteCommandImpl(FavoriteDirectory parameter)
            {
                // Paste needs a directory as the target, and FavoriteClipboard must report that
                // its content can go into that directory.
                return parameter != null && FavoriteClipboard.CanPaste(parameter);
            }
        }

        /// <summary>
        /// Copy is typed on FavoriteEntry, while Cut takes any FavoriteTreeNode.
        /// </summary>
        private class FavoriteCopy : ContextMenuItemViewModel<FavoriteEntry>
        {
            public FavoriteCopy(ContextMenuViewModel menu) : base(menu)
            {
            }

            public override string Title => "Copy";

            protected override void ExecuteCommandImpl(FavoriteEntry parameter)
            {
                parameter.Copy();
            }

            protected override bool CanExecuteCommandImpl(FavoriteEntry parameter)
            {
                return parameter != null;
            }
        }

        private class FavoriteCut : ContextMenuItemViewModel<FavoriteTreeNode>
        {
            public FavoriteCut(ContextMenuViewModel menu) : base(menu)
            {
            }

            public override string Title => "Cut";

            protected override void ExecuteCommandImpl(FavoriteTreeNode parameter)
            {
                parameter.Cut();
            }

            protected override bool CanExecuteCommandImpl(FavoriteTreeNode parameter)
            {
                return parameter != null;
            }
        }

        private class FavoriteEdit : ContextMenuItemViewModel<FavoriteTreeNode>
        {
            public FavoriteEdit(ContextMenuViewModel menu) : base(menu)
            {
            }

            public override string Title => "Edit";

            protected override void ExecuteCommandImpl(FavoriteTreeNode parameter)
            {
                parameter.Edit();
            }

            protected override bool CanExecuteCommandImpl(FavoriteTreeNode parameter)
            {
                return parameter != null;
            }
        }

        private class FavoriteOpenInNewWindow : ContextMenuItemViewModel<FavoriteTreeNode>
        {
            public FavoriteOpenInNewWindow(ContextMenuViewModel menu) : base(menu)
            {
            }

            public override string Title => "Open in new window";

            protected override void ExecuteCommandImpl(FavoriteTreeNode parameter)
            {
                // The node is handed to the command of the window view model returned by
                // GetTopSdmWindowViewModel; this menu does not open anything itself.
                AppEnvironment.Instance.GetTopSdmWindowViewModel().OpenFavoriteEntryInNewWindowCommand.Execute(parameter);
            }

            protected override bool CanExecuteCommandImpl(FavoriteTreeNode parameter)
            {
                return parameter != null;
            }
        }

        private class FavoriteOpenInNewTab : ContextMenuItemViewModel<FavoriteTreeNode>
        {
            public FavoriteOpenInNewTab(ContextMenuViewModel menu) : base(menu)
            {
            }

            public override string Title => "Open in new tab";

            protected override void ExecuteCommandImpl(FavoriteTreeNode parameter)
            {
                AppEnvironment.Instance.GetTopSdmWindowViewModel().OpenFavoriteEntryInNewTabCommand.Execute(parameter);
            }

            protected override bool CanExecuteCommandImpl(FavoriteTreeNode parameter)
            {
                return parameter != null;
            }
        }

        #endregion
    }
}
