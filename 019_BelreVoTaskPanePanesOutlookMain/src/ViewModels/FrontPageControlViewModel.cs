/*
 * Front-page panel view model: the shared panel base built around the main view model, plus a
 * settable SioHostDescription.
 */
using BelreVo.TaskPane.Panes.OutlookMain.Utilities;

namespace BelreVo.TaskPane.Panes.OutlookMain.ViewModels
{
    class FrontPageControlViewModel : PanelForOutlookMainViewModel
    {
        public override string SioHostDescription { get; set; }

        internal FrontPageControlViewModel(OutlookMainViewModel container) : base(container) { }
    }
}
