/*
 * Holds the application view model passed at construction and exposes it read-only as App.
 */
namespace PelvaRio
{
    public class LorraTroViewModel : BaseViewModel
    {
        private ApplicationViewModel app;

        public LorraTroViewModel(ApplicationViewModel app_model)
        {
            this.app = app_model;
        }

        public ApplicationViewModel App => app;
    }
}
