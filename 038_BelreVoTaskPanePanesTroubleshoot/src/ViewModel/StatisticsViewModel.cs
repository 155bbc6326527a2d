/*
 * Lists every statistic from the Constants table as a checkable item and runs either the checked
 * ones or all of them. Each statistic is logged under its own subtopic inside one timestamped
 * Statistics topic.
 */
using System;
using System.Collections.Generic;
using BelreVo.TaskPane.Panes.Troubleshooting.Controls;
using BelreVo.TaskPane.Panes.Troubleshooting.Model;
using BelreVo.Utilities.Atlas;
using Excel = Microsoft.Office.Interop.Excel;
using Microsoft.Office.Interop.Excel;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Office.Excel;

namespace BelreVo.TaskPane.Panes.Troubleshooting.ViewModel
{
    public class StatisticsViewModel : ViewModelBase
    {
        #region Properties
        public List<CheckableItem<Statistic>> AllStatistics { get; set; }
        #endregion

        public StatisticsViewModel()
        {
            AllStatistics = new List<CheckableItem<Statistic>>();
            // Column 0 of each row is the id, used as both label and handler key; column 1 is the
            // description.
            for (int index = 0; index <= Constants.AllStatistics.GetUpperBound(0); index++)
            {
                var statistic = new Statistic(Constants.AllStatistics[index, 0], Constants.AllStatistics[index, 1]);
                AllStatistics.Add(new CheckableItem<Statistic>(statistic, statistic.Id));
            }
        }

        /// <summary>
        /// Only resets the check boxes; the list itself is kept.
        /// </summary>
        public void ClearChecked()
        {
            foreach (var item in AllStatistics)
            {
                item.IsChecked = false;
            }
        }

        public void RunSelected()
        {
			TreeLogViewModel.Current.OpenTopic($"{DateTime.Now.ToShortTimeString()} {Shared.GetFilename()} - Statistics");

			foreach (var item in AllStatistics)
			{
                if (!item.IsChecked) 
                    continue;
                // Wrapping each run in its own topic makes whatever the handler logs nest under
                // the statistic's label.
                TreeLogViewModel.Current.OpenTopic(item.Label);
                StatisticsHandlerViewModel.Run(item.Label);
                TreeLogViewModel.Current.CloseTopic();
			}

			TreeLogViewModel.Current.CloseTopic();
        }
	    public void RunAll()
	    {
		    TreeLogViewModel.Current.OpenTopic($"{DateTime.Now.ToShortTimeString()} {Shared.GetFilename()} - Statistics");

		    // Same as RunSelected but ignores the IsChecked state.
		    foreach (var item in AllStatistics)
		    {
                TreeLogViewModel.Current.OpenTopic(item.Label);
                StatisticsHandlerViewModel.Run(item.Label);
                TreeLogViewModel.Current.CloseTopic();
		    }

		    TreeLogViewModel.Current.CloseTopic();
	    }
    }
}
