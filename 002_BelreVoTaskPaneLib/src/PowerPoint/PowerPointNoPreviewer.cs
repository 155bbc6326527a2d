/*
 * A previewer that shows nothing: the show and clear methods are empty, HasPreview is always
 * false, and Dispose only calls the empty ClearPreview.
 */
namespace BelreVo.TaskPane.Lib.PowerPoint
{
    public class PowerPointNoPreviewer : IPowerPointPreviewer
    {
        #region Public Methods

        public void Dispose() => ClearPreview();

        public void ShowInsertPreview(PowerPointOutputText output)
        {}

        public void ShowEditPreview(PowerPointOutputText output, string guid, string previousTicker, string previousFormula, string previousFormat, string previousLayout)
        {}

        public void ClearPreview()
        {}
        #endregion

        #region Public Properties

        public bool HasPreview => false;

        #endregion
    }
}
