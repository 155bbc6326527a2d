/*
 * A user control that displays a collection of control data models as a bar and spaces the
 * generated controls apart once it has loaded. ControlModelsSource supplies the models and
 * InnerMargin sets the gap width. The constructor makes the control its own DataContext, so its
 * markup can bind to both properties. The Loaded handler then finds the rendered DynamicControl
 * children and sets their right margins.
 */
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using EvtaTra.Utilities;
using EvtaTra.Utilities.ExtensionMethods;

namespace BrataRex.DynamicControlBar
{
    /// <summary>
    /// Allows users to create basic, reusable, control bars with new or pre-existing controls. This does not replace the standard creation of controls.
    /// </summary>
    public partial class DynamicControlBar : UserControl
    {
        public static readonly DependencyProperty ControlModelsSourceProperty = DependencyProperty.Register(nameof(ControlModelsSource),
            typeof(Collection<ControlDataModel>),
            typeof(DynamicControlBar),
            new PropertyMetadata(null));

        public static readonly DependencyProperty InnerMarginProperty = DependencyProperty.Register(nameof(InnerMargin),
            typeof(int),
            typeof(DynamicControlBar),
            new PropertyMetadata(0));

        public Collection<ControlDataModel> ControlModelsSource
        {
            get => (Collection<ControlDataModel>)GetValue(ControlModelsSourceProperty);
            set => SetValue(ControlModelsSourceProperty, value);
        }

        public int InnerMargin
        {
            get => (int)GetValue(InnerMarginProperty);
            set => SetValue(InnerMarginProperty, value);
        }

        public DynamicControlBar()
        {
            InitializeComponent();
            DataContext = this;
            Loaded += DynamicButtonBar_Loaded;
        }

        private void DynamicButtonBar_Loaded(object sender, RoutedEventArgs e)
        {
            // Runs after loading, when the items control's children can be found in the visual
            // tree. Any failure is logged and not rethrown.
            try
            {
                ApplyInnerMargins();
            }
            catch (Exception exc)
            {
                Logger.LogError(exc);
            }
        }

        private void ApplyInnerMargins()
        {
            var dynamicControls = icDynamicControls.TryFindVisualChildren<DynamicControl>(false).ToList();
            var marginWithInnerMargin = new Thickness(0, 0, InnerMargin, 0);
            var emptyMargin = new Thickness(0);

            // Every control except the last gets a right margin of InnerMargin, so gaps appear
            // only between controls. For example, with three controls and InnerMargin 8, the first
            // two get Thickness(0,0,8,0) and the third gets 0.
            for (int i = 0; i < dynamicControls.Count; i++)
            {
                dynamicControls[i].Margin = i == dynamicControls.Count - 1 ? emptyMargin : marginWithInnerMargin;
            }
        }
    }
}
