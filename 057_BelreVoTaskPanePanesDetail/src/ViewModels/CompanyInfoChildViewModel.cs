using BelreVo.TaskPane.FuelService.Models;

namespace BelreVo.TaskPane.Panes.Detail.ViewModels
{
    /// <summary> View Model (VM) for creating binding between child collection to its corresponding view (UI).</summary>
    public class CompanyInfoChildViewModel
    {
        /// <summary>child of the toplevel child.</summary>
        private CompanyInfoChild _companyInfoChild;

        /// <summary> Creates view for a CompanyInfoChildViewModel.</summary>
        /// <param name="companyInfoChild">CompanyInfoChild for which VM needs to be created.</param>
        public CompanyInfoChildViewModel(CompanyInfoChild companyInfoChild)
        {
            // Not checked for null; both getters dereference it.
            _companyInfoChild = companyInfoChild;
        }

        /// <summary> Gets Name of child </summary>
        public string Name
        {
            get { return _companyInfoChild.Name; }
        }

        /// <summary> Gets fontcolor of child </summary>
        public int Color
        {
            // Passed through as an integer; converting it to a brush is left to the view.
            get { return _companyInfoChild.Color; }
        }
    }
}
