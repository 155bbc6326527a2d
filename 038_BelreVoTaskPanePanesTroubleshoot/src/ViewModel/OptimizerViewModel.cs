/*
 * Builds the checkable list of optimizations from a constant table and runs the checked ones
 * through OptimizerHandlerViewModel.Run, inside a log topic stamped with the time and file name.
 */
using BelreVo.TaskPane.Panes.Troubleshooting.Controls;
using BelreVo.TaskPane.Panes.Troubleshooting.Model;
using BelreVo.Utilities.Atlas;
using System;
using System.Collections.Generic;

namespace BelreVo.TaskPane.Panes.Troubleshooting.ViewModel
{
    public class OptimizerViewModel : ViewModelBase
    {
        public List<CheckableItem<Optimizer>> AllOptimizations { get; set; }

        public OptimizerViewModel()
        {
            AllOptimizations = new List<CheckableItem<Optimizer>>();

            // GetUpperBound(0) is the last row index, so the <= bound covers every row. Columns 0
            // and 1 of each row go to the Optimizer constructor.
            for (int i = 0; i <= Constants.AllOptimizations.GetUpperBound(0); i++)
            {
                Optimizer OptimizerItem = new Optimizer(Constants.AllOptimizations[i, 0], Constants.AllOptimizations[i, 1]);
                AllOptimizations.Add(new CheckableItem<Optimizer>(OptimizerItem, OptimizerItem.Id));
            }
        }

        public void ClearChecked()
        {
            foreach (CheckableItem<Optimizer> OptimizerItem in AllOptimizations)
            {
                OptimizerItem.IsChecked = false;
            }
        }

        /// <summary>
        /// Each checked item's Label is passed as the action id, so it must equal a string that Run
        /// recognizes; any other label is logged as an unknown action. Handler topics nest inside
        /// the topic opened here.
        /// </summary>
        public void RunSelected()
        {
            TreeLogViewModel.Current.OpenTopic(DateTime.Now.ToShortTimeString() + " " + Shared.GetFilename() + " - Optimizations");
            foreach (CheckableItem<Optimizer> OptimizerItem in AllOptimizations)
            {
                if (OptimizerItem.IsChecked)
                {
                    OptimizerHandlerViewModel.Run(OptimizerItem.Label);
                }
            }
            TreeLogViewModel.Current.CloseTopic();
        }

    }


}
