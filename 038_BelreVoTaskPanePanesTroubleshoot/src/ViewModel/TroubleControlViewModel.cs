/*
 * Creates and owns the pane's sub-view-models and the log tree, and disposes them together.
 */
using System;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Troubleshooting.ViewModel
{
    public class TroubleControlViewModel : ViewModelBase
    {
        public ActionsViewModel ActionsViewModel { get; set; }
        public IteratorViewModel IteratorViewModel { get; set; }
        public StatisticsViewModel StatisticsViewModel { get; set; }
        public TreeLogViewModel TreeLogViewModel { get; set; }
        public OptimizerViewModel OptimizerViewModel { get; set; }

        public TroubleControlViewModel()
        {
            // Any exception is logged and swallowed, which leaves every property after the failing
            // step unset.
            try
            {
                ActionsViewModel = new ActionsViewModel();
                IteratorViewModel = new IteratorViewModel();
                // TreeLogViewModel here names the type, since Initialize and Root are static;
                // Initialize must run before Root is read.
                TreeLogViewModel.Initialize();
                TreeLogViewModel = TreeLogViewModel.Root;
                StatisticsViewModel = new StatisticsViewModel();
                OptimizerViewModel = new OptimizerViewModel();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        protected override void OnDispose()
        {
            // Disposal runs in the reverse order of creation, before the base cleanup.
            OptimizerViewModel.Dispose();
            StatisticsViewModel.Dispose();
            TreeLogViewModel.Dispose();
            IteratorViewModel.Dispose();
            ActionsViewModel.Dispose();

            base.OnDispose();
        }
    }
}
