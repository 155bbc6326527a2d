/*
 * Lets the user pick one iteration type and a count, then times that many runs of its handler and
 * logs each duration plus an average. The choice list starts with a placeholder whose Element is
 * null, which RunSelected treats as no selection. Results go into two nested log topics, which are
 * opened and closed in matching pairs.
 */
using System;
using System.Collections.ObjectModel;
using System.Threading;
using BelreVo.TaskPane.Panes.Troubleshooting.Controls;
using BelreVo.TaskPane.Panes.Troubleshooting.Model;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Troubleshooting.ViewModel
{
    public class IteratorViewModel : ViewModelBase
    {
        /// <summary>
        /// Static, so every instance shares this one placeholder object; RunSelected recognises it
        /// by its null Element rather than by reference.
        /// </summary>
        public static CheckableItem<IteratorType> DefaultIteratorType = new CheckableItem<IteratorType>(null, "Select item from list");
        private CheckableItem<IteratorType> _selectedIteratorType = DefaultIteratorType;
        public CheckableItem<IteratorType> SelectedIteratorType
        {
            get { return _selectedIteratorType; }
             set { _selectedIteratorType = value; }
        }       
        
        public ObservableCollection<CheckableItem<IteratorType>> AllIteratorTypes { get; set; }
        public string Iterations { get; set; }
       
        public IteratorViewModel()
        {
            Iterations = "1";
            AllIteratorTypes = new ObservableCollection<CheckableItem<IteratorType>>();

            AllIteratorTypes.Add(DefaultIteratorType);
            for (int index = 0; index <= Constants.AllIterators.GetUpperBound(0); index++)
            {
                // The ActiveFields refresh entry is listed only when that feature is active for
                // the product.
                if (Constants.AllIterators[index, 0] == "Refresh All ActiveFields" && !AtlasProductValidity.IsAtlasFeatureActive("ActiveFieldsExcel"))
                    continue;

                var itType = new IteratorType(Constants.AllIterators[index, 0], Constants.AllIterators[index, 1]);
                AllIteratorTypes.Add(new CheckableItem<IteratorType>(itType, itType.Id));
            }
        }

        public void RunSelected()
        {
            // Validate Iterations as a + integer
            int iterations;
            // If Iterations is null or not an integer, TryParse leaves iterations at 0, so the
            // next check returns; e.g. "3" gives three runs, while "0" or "-2" gives none.
            var result = int.TryParse(Iterations, out iterations);
            if (iterations <= 0) return;

            if (SelectedIteratorType == null || SelectedIteratorType.Element == null) return;

            var timer = new Model.Timer(SelectedIteratorType.Label, iterations);

            TreeLogViewModel.Current.OpenTopic(String.Format("{0} {1} - Event Timer", DateTime.Now.ToShortTimeString(), Shared.GetFilename()));

            TreeLogViewModel.Current.OpenTopic(timer.Type);
            if (Iterations != null && result)
            {
                for (int j = 0; j < iterations; j++)
                {
                    // Each pass brackets only the handler call with the two measurements, so the
                    // logging and the pause below are not timed.
                    timer.MeasureBefore();
                    IteratorHandlerViewModel.Run(timer.Type);
                    timer.MeasureAfter();

                    var time = Shared.TimeSpanToString(timer.GetLatestReport());
                    TreeLogViewModel.Current.AddMeasurement("Iteration #" + (j + 1) + ": " + time, "Iteration #" + (j + 1), timer.GetLatestReport(), Constants.MeasureUnits.TimeSpan,
                        false);

                    Thread.Sleep(2011);
                }

                // An average is logged as an aggregate only when there is more than one iteration.
                if (iterations > 1)
                {
                    var average = timer.GetAverage();
                    var averageTime = Shared.TimeSpanToString(average);
                    TreeLogViewModel.Current.AddMeasurement("Average: " + averageTime, "Average", average, Constants.MeasureUnits.TimeSpan, true);
                }
            }
            // Two closes unwind the timer topic and then the timestamped header topic.
            TreeLogViewModel.Current.CloseTopic();
            TreeLogViewModel.Current.CloseTopic();
        }
    }
}
