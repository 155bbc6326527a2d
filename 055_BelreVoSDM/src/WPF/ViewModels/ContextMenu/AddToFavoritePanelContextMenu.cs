/*
 * Builds a context menu offering Delete and Edit for a favorites folder. Both items cast the
 * clicked element to FavoriteDirectory through the generic item base. They stay disabled for
 * anything else, since the cast then gives null. The menu uses the parameterless base constructor,
 * so its SdmWindowViewModel stays null, and neither item reads it.
 */
using BelreVo.SDM.WPF.ViewModels.Favorites;

namespace BelreVo.SDM.WPF.ViewModels.ContextMenu
{
    public class AddToFavoritePanelContextMenu : ContextMenuViewModel
    {
        #region Menu Items

        private class DeleteFavoriteFolder : ContextMenuItemViewModel<FavoriteDirectory>
        {
            public DeleteFavoriteFolder(ContextMenuViewModel menu) : base(menu)
            {
            }

            public override string Title
            {
                get { return "Delete"; }
            }

            protected override void ExecuteCommandImpl(FavoriteDirectory parameter)
            {
                // Removes this folder from its parent's lists and then clears its Parent.
                parameter.Delete();
            }

            protected override bool CanExecuteCommandImpl(FavoriteDirectory parameter)
            {
                return parameter != null;
            }
        }

        private class EditFavoriteFolder : ContextMenuItemViewModel<FavoriteDirectory>
        {
            public EditFavoriteFolder(ContextMenuViewModel menu) : base(menu)
            {
            }

            public override string Title
            {
                get { return "Edit"; }
            }

            protected override void ExecuteCommandImpl(FavoriteDirectory parameter)
            {
                parameter.Edit();
            }

            protected override bool CanExecuteCommandImpl(FavoriteDirectory parameter)
            {
                return parameter != null;
            }
        }

        #endregion Menu Items

        public AddToFavoritePanelContextMenu()
        {
            Add(new DeleteFavoriteFolder(this));
            Add(new EditFavoriteFolder(this));
        }
    }
}
