/*
 * Builds the zoom drop-down for the PDF view: five fixed percentages, a separator, then fit-height
 * and fit-width. Each item keeps a reference to this menu and, when run, calls SetZoomValue or
 * SetZoomMode here. Those calls forward unchanged to the PdfiumNavigationViewModel given at
 * construction. Items build their RelayCommand once in their constructor and return that same
 * instance on every get.
 */
using DMUtilities;
using BelreVo.SDM.WPF.ViewModels.Document;
using PdfiumViewer;
using System.Windows.Input;
namespace BelreVo.SDM.WPF.ViewModels.ContextMenu
{
    public class ZoomMenuViewModel : ContextMenuViewModel
    {
        private class SetZoomValueMenuItem : ContextMenuItemViewModel
        {
            private readonly int _zoomValue;
            private readonly string _menuText;
            private readonly RelayCommand _command;
            public SetZoomValueMenuItem(ZoomMenuViewModel menu, int zoomValue) : base(menu)
            {
                _zoomValue = zoomValue;
                // Menu text is the value followed by a percent sign, e.g. 125 gives "125%".
                _menuText = string.Format("{0}%", _zoomValue);
                // The command parameter is ignored, because the value comes from the field
                // captured with this item.
                _command = new RelayCommand((_) =>
                {
                    menu.SetZoomValue(_zoomValue);
                });
            }

            public override ICommand Command
            {
                get { return _command; }
            }

            public override string Title
            {
                get { return _menuText; }
            }
        }

        private class SetZoomModeMenuItem : ContextMenuItemViewModel
        {
            private readonly PdfViewerZoomMode _zoomMode;
            private readonly string _menuText;
            private RelayCommand _command;
            public SetZoomModeMenuItem(ZoomMenuViewModel menu, PdfViewerZoomMode zoomMode, string menuText) : base(menu)
            {
                _zoomMode = zoomMode;
                // The title is supplied by the caller rather than derived from the mode.
                _menuText = menuText;
                _command = new RelayCommand((_) =>
                {
                    menu.SetZoomMode(_zoomMode);
                });
            }

            public override ICommand Command
            {
                get { return _command; }
            }

            public override string Title
            {
                get { return _menuText; }
            }
        }

        private readonly PdfiumNavigationViewModel _navigator;
        /// <summary>
        /// Built with the parameterless base constructor, so SdmWindowViewModel stays null, and
        /// none of these items read it.
        /// </summary>
        public ZoomMenuViewModel(PdfiumNavigationViewModel viewModel)
        {
            _navigator = viewModel;
            // Items appear in the order added, largest zoom first.
            Add(new SetZoomValueMenuItem(this, 150));
            Add(new SetZoomValueMenuItem(this, 125));
            Add(new SetZoomValueMenuItem(this, 100));
            Add(new SetZoomValueMenuItem(this, 75));
            Add(new SetZoomValueMenuItem(this, 50));
            Add(new ContextMenuSeperator(this));
            Add(new SetZoomModeMenuItem(this, PdfViewerZoomMode.FitHeight, "Fit Height"));
            Add(new SetZoomModeMenuItem(this, PdfViewerZoomMode.FitWidth, "Fit Width"));
        }

        public void SetZoomValue(int zoomValue)
        {
            _navigator.SetZoomValue(zoomValue);
        }

        public void SetZoomMode(PdfViewerZoomMode mode)
        {
            _navigator.SetZoomMode(mode);
        }
    }
}
