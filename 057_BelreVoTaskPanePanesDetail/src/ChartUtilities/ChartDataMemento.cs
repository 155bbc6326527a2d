/*
 * Wraps one saved chart-data state, a cell dictionary, for the undo and redo stacks; the reference
 * is stored as given, without copying.
 */
namespace BelreVo.TaskPane.Panes.Detail.ChartUtilities
{
    public class ChartDataMemento
    {
        private readonly ChartDataGridCellChangedDictionary _state;

        public ChartDataMemento(ChartDataGridCellChangedDictionary state)
        {
            _state = state;
        }

        public ChartDataGridCellChangedDictionary State
        {
            get 
            {
                return _state;
            }
        }
    }
}
