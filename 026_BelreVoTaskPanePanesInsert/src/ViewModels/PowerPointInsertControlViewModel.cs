/*
 * PowerPoint variant of the insert control view model. It supplies PowerPoint options, a preview
 * manager and an outputter through the base class hooks. After base setup it forces
 * single-identifier mode and disables Excel interaction.
 */
using BelreVo.TaskPane.FuelService.Services;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    public class PowerPointInsertControlViewModel : InsertControlViewModelBase
    {
        public static PowerPointInsertControlViewModel Create()
        {
            // Setup's result is cast back; the cast yields null if Setup returns an object of
            // another type.
            return InsertControlViewModelBase.Setup(new PowerPointInsertControlViewModel()) as PowerPointInsertControlViewModel;
        }

        protected override OptionsViewModel CreateOptions()
        {
            return new PowerPointInsertOptionsViewModel();
        }

        protected override PreviewManagerBase CreatePreviewManager()
        {
            return new PowerPointInsertPreviewManager();
        }

        protected override void InsertImplementation()
        {
            // Each insert builds a fresh outputter bound to this view model and runs it
            // immediately.
            var o = new PowerPointFormulaOutputter(this);
            o.Execute();
        }

        protected override void SetupOptionsAndViewModels()
        {
            base.SetupOptionsAndViewModels();
            IdentifierListViewModel.UseSingleIdentifierMode = true;

            _controller.DisableExcelInteraction();
        }
    }
}
