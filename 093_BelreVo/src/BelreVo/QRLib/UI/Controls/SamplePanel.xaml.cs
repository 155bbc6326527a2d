/*
 * A WPF user control that exposes an ExcelOutput object and four canvas geometry values as
 * dependency properties, so that markup and callers can bind to them. Each CLR property only wraps
 * GetValue and SetValue. Values set through bindings or styles therefore bypass these setters.
 */
using QuickReportUI;
using System.Windows;
using System.Windows.Controls;

namespace BelreVo.QRLib.UI.Controls
{
    /// <summary>
    /// Interaction logic for SamplePanel.xaml
    /// </summary>
    internal partial class SamplePanel : UserControl
    {
        /// <summary>
        /// Registered without metadata, so the default is null and no change callback runs.
        /// </summary>
        public static readonly DependencyProperty ExcelOutputProperty = DependencyProperty.Register("ExcelOutput", typeof(ExcelOutput), typeof(SamplePanel));
        public ExcelOutput ExcelOutput
        {
            get { return (ExcelOutput)GetValue(ExcelOutputProperty); }
            set
            {
                SetValue(ExcelOutputProperty, value);
            }
        }

        /// <summary>
        /// Defaults are top 20, left 70, height 160 and width 300. None of the registrations
        /// validates or coerces its value, so negative or NaN values are stored as given.
        /// </summary>
        public static readonly DependencyProperty CanvasTopProperty = DependencyProperty.Register("CanvasTop", typeof(double), typeof(SamplePanel), new PropertyMetadata(20.0));
        public double CanvasTop
        {
            get { return (double)GetValue(CanvasTopProperty); }
            set { SetValue(CanvasTopProperty, value); }
        }

        public static readonly DependencyProperty CanvasLeftProperty = DependencyProperty.Register("CanvasLeft", typeof(double), typeof(SamplePanel), new PropertyMetadata(70.0));
        public double CanvasLeft
        {
            get { return (double)GetValue(CanvasLeftProperty); }
            set { SetValue(CanvasLeftProperty, value); }
        }

        public static readonly DependencyProperty CanvasHeightProperty = DependencyProperty.Register("CanvasHeight", typeof(double), typeof(SamplePanel), new PropertyMetadata(160.0));
        public double CanvasHeight
        {
            get { return (double)GetValue(CanvasHeightProperty); }
            set { SetValue(CanvasHeightProperty, value); }
        }

        public static readonly DependencyProperty CanvasWidthProperty = DependencyProperty.Register("CanvasWidth", typeof(double), typeof(SamplePanel), new PropertyMetadata(300.0));
        public double CanvasWidth
        {
            get { return (double)GetValue(CanvasWidthProperty); }
            set { SetValue(CanvasWidthProperty, value); }
        }

        public SamplePanel()
        {
            InitializeComponent();
        }
    }
}
