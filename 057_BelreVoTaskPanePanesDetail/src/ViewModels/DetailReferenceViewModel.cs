using BelreVo.TaskPane.FuelService.Models;

namespace BelreVo.TaskPane.Panes.Detail.ViewModels
{
    /// <summary> View Model (VM) for creating binding between reference collection to its corresponding view (UI).</summary>
    public class DetailReferenceViewModel
    {
        /// <summary>Reference object.</summary>
        private DetailReference _reference;

        /// <summary> Creates view for a DetailReference.</summary>
        /// <param name="reference">DetailReference for which VM needs to be created.</param>
        public DetailReferenceViewModel(DetailReference reference)
        {
            // Stored as given; each getter dereferences it, so a null reference fails when the
            // view first binds.
            _reference = reference;
        }

        /// <summary> Gets Name reference </summary>
        public string Name
        {
            // This type does not derive from ViewModelBase, so bindings to it are one-time reads
            // with no change notification.
            get { return _reference.Name; }
        }

        /// <summary> Gets value </summary>
        public string Value
        {
            get { return _reference.Value; }
        }
    }
}
