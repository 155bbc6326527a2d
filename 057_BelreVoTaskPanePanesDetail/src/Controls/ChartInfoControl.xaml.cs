/*
 * Code-behind for the chart info view that only builds the XAML content. No DataContext is set
 * here, so its bindings resolve against whatever the parent supplies.
 */
using System.Windows.Controls;
using BelreVo.TaskPane.Panes.Detail.ViewModels;
using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Panes.Detail.Controls
{
    /// <summary>
    /// Interaction logic for ChartInfoControl.xaml
    /// </summary>
    public partial class ChartInfoControl : UserControl
    {
        #region CONSTRUCTORS AND DESTRUCTORS -----------------------------------

        /// <summary>
        /// Standard constructor
        /// </summary>
        public ChartInfoControl()
        {
            InitializeComponent();
        }

        #endregion CONSTRUCTORS AND DESTRUCTORS --------------------------------
    }
}
