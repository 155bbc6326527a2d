using System;
using System.Windows;
using System.Windows.Controls;

using BelreVo.Platform.Application.ICS.General;

namespace BelreVo.Platform.Application.ICS.Application.Panes.Drawing
{
    /// <summary>
    /// Control for viewing and modifying data of underlying data view model.
    /// </summary>
    public partial class DataValueToolOptionView : UserControl
    {
        /// <summary>
        /// Dependecy property for the value of the underlying instance of DataValueToolOptionView.
        /// </summary>
        public static readonly DependencyProperty ValueProperty =
            DependencyProperty.Register(
                "Value",
                typeof(object),
                typeof(DataValueToolOptionView),
                new FrameworkPropertyMetadata()
                {
                    BindsTwoWayByDefault = true,
                });

        /// <summary>
        /// Dependency property for type of the underlying instance of DataValueToolOptionView.
        /// </summary>
        public static readonly DependencyProperty TypeProperty =
            DependencyProperty.Register(
                "Type",
                typeof(DataType),
                typeof(DataValueToolOptionView),
                new FrameworkPropertyMetadata() { DefaultValue = DataType.None });

        /// <summary>
        /// Initializes a new instance of the DataValueToolOptionView class.
        /// </summary>
        public DataValueToolOptionView()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Binds two-way by default, so edits in the control flow back to the source without
        /// Mode=TwoWay.
        /// </summary>
        public object Value
        {
            get { return GetValue(ValueProperty); }
            set { SetValue(ValueProperty, value); }
        }

        /// <summary>
        /// Defaults to Invalid until bound, which the template selector maps to the not-supported
        /// template.
        /// </summary>
        public DataType Type
        {
            get { return (DataType)GetValue(TypeProperty); }
            set { SetValue(TypeProperty, value); }
        }
    }
}
