/*
 * Insert-mode view model for Word. It supplies Word-specific options and preview objects to the
 * shared insert base class and outputs the formula through WordFormulaOutputter.
 */
namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    public class WordInsertControlViewModel : InsertControlViewModelBase
    {
        #region Constructors
        /// <summary>
        /// Setup must run on the new instance, which is why the constructor is protected.
        /// </summary>
        public static WordInsertControlViewModel Create()
            => InsertControlViewModelBase.Setup(new WordInsertControlViewModel()) as WordInsertControlViewModel;
        #endregion
        #region Constructors and Destructors

        /// <summary>
        /// Initializes a new instance of the <see cref="WordInsertControlViewModel"/> class.
        /// </summary>
        protected WordInsertControlViewModel()
        { }
        #endregion

        #region Methods
        protected override Panes.Insert.ViewModels.OptionsViewModel CreateOptions()
            => new WordInsertOptionsViewModel();

        protected override PreviewManagerBase CreatePreviewManager()
            => new WordPreviewManager();

        /// <summary>
        /// The whole insert is delegated to a WordFormulaOutputter built on this view model.
        /// </summary>
        protected override void InsertImplementation()
            => new WordFormulaOutputter(this).Execute();

        protected override void SetupOptionsAndViewModels()
        {
            // The base setup runs first so that IdentifierListViewModel and the controller exist
            // before they are adjusted.
            base.SetupOptionsAndViewModels();
            this.IdentifierListViewModel.UseSingleIdentifierMode = true;
            this._controller.DisableExcelInteraction();
        }
        #endregion
    }
}
