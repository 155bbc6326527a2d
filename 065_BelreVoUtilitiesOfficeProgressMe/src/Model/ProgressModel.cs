/*
 * Plain state behind one meter window; only Cancelable is fixed at construction, while the view
 * model changes the rest.
 */
namespace BelreVo.Utilities.OfficeProgressMeter.Model
{
    internal class ProgressModel
    {
        public string Title;
        public string Status;

        public byte Progress;
        public bool Indeterminate;
        public readonly bool Cancelable;

        public ProgressModel(bool cancelable)
        {
            Cancelable = cancelable;
        }
    }
}
