using System;
using System.Windows;
using System.Windows.Controls;

namespace HDA
{
    public partial class HDAControl : UserControl
    {
        public HDAControl()
        {
            // This runs first so the size set below overrides whatever the markup gives.
            InitializeComponent();

            // We need the Width and Height to be NaN (auto-size)
            // in order for the maximization in BelreVo to work.
            Width = Double.NaN;
            // NaN means auto-size; a fixed size would keep the control from filling the host
            // window.
            Height = Double.NaN;
        }
    }
}
