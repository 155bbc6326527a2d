#region Using Directives

using System.Windows;
using System.Windows.Controls;

using BelreVo.TaskPane.Lib;

#endregion

namespace BelreVo.TaskPane.Panes.Debug.Controls
{
    /// <summary>
    /// Interaction logic for FuelServiceLogControl.xaml
    /// </summary>
    public partial class FuelServiceLogControl : UserControl
    {
        #region Construction
        
        /// <summary>
        /// Initializes a new instance of the <see cref="FuelServiceLogControl"/> class.
        /// </summary>
        public FuelServiceLogControl()
        {
            // The layout is an empty grid, and the control does nothing beyond loading its XAML.
            InitializeComponent();
        }
        #endregion
    }
}
