/*
 * Holds the state for one insert: a fresh ArgumentValueCache and the preview manager supplied by
 * the caller, both set only in the constructor.
 */
namespace BelreVo.TaskPane.Panes.Insert
{
    public class InsertState
    {
        public ArgumentValueCache ArgumentValueCache { get; private set; }

        public PreviewManagerBase PreviewManager { get; private set; }

        public InsertState(PreviewManagerBase previewManager)
        {
            ArgumentValueCache = new ArgumentValueCache();

            PreviewManager = previewManager;
        }
    }
}
