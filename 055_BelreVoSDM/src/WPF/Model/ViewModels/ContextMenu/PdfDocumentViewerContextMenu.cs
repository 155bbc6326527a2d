/*
 * Context menu for the PDF viewer that only hands the window view model to its base and adds no
 * items itself.
 */
using EvtaTra.Utilities;
using BelreVo.SDM.WPF.ViewModels.ContextMenu;
using BelreVo.SDM.WPF.ViewModels.Document;
using BelreVo.SDM.WPF.ViewModels.Specialized;
using SDMUtilities.Utilities;

namespace BelreVo.SDM.WPF.Model.ViewModels.ContextMenu
{
    public class PdfDocumentViewerContextMenu : ContextMenuViewModel
    {
        public PdfDocumentViewerContextMenu(SdmWindowViewModel sdmWindowViewModel) : base(sdmWindowViewModel)
        {
        }
    }
}
