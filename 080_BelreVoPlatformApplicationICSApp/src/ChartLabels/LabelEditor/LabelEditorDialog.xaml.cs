using System.Diagnostics.CodeAnalysis;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Microsoft.Windows.Controls;

namespace BelreVo.Platform.Application.ICS.Application.ChartLabels.LabelEditor
{
    /// <summary>
    /// Interaction logic for LabelEditorDialog.xaml
    /// </summary>
    public class LabelEditorDialog : UserControl, System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector
    {
        private LabelEditorViewModel _viewModel;

        public LabelEditorDialog()
        {
            InitializeComponent();
            DataContextChanged += DataContextChangeEventHanlder;

        }
  
        void DataContextChangeEventHanlder(object sender, DependencyPropertyChangedEventArgs args)
        {
            var viewModel = args.NewValue as LabelEditorViewModel;
            _viewModel = viewModel;
        }

        private void Preview_Click(object sender, RoutedEventArgs args)
        {
            if (null == _viewModel)
            {
                return;
            }

            _viewModel.RequestLabelPreview();
        }

        private void FormulaBox_GotKeyboardFocus(object sender, RoutedEventArgs e)
        {
            FormulaPopup.IsOpen = true;
        }

        private void FormulaBox_PreviewKeyDown(object sender, KeyEventArgs args)
        {
            if (args.Key == Key.Tab || args.Key == Key.Enter)
            {
                if (null == _viewModel)
                {
                    return;
                }
                _viewModel.IntelliReplaceFormula();
                args.Handled = true;
                FormulaBox.CaretIndex = FormulaBox.Text.Length;
            }
            else if (args.Key == Key.Down)
            {
                SearchResults.Focus();
            }
            PutPopupOnCursor();
        }

        private void FormulaPopup_Opened(object sender, System.EventArgs e)
        {
            PutPopupOnCursor();
        }

        private void SearchResult_MouseDown(object sender, MouseButtonEventArgs args)
        {
            if (args.ClickCount == 2)
            {
                if (null == _viewModel)
                {
                    return;
                }
                _viewModel.IntelliReplaceFormula();
                FormulaBox.CaretIndex = FormulaBox.Text.Length;
            }
        }

        private void SearchResults_KeyDown(object sender, KeyEventArgs args)
        {
            if (args.Key != Key.Down && args.Key != Key.Up && args.Key != Key.Enter && args.Key != Key.Tab)
            {
                FormulaBox.Focus();
                return;
            }
            if (args.Key == Key.Up)
            {
                if (SearchResults.SelectedIndex == 0)
                {
                    FormulaBox.Focus();
                    return;
                }
            }
            else if (args.Key == Key.Enter || args.Key == Key.Tab && null != _viewModel)
            {
                _viewModel.IntelliReplaceFormula();
                FormulaBox.Focus();
                FormulaBox.CaretIndex = FormulaBox.Text.Length;
                args.Handled = true;
            }
        }

        private void PutPopupOnCursor()
        {
            //This is how you place a popup relative to the carat position.
            FormulaPopup.PlacementRectangle = FormulaBox.GetRectFromCharacterIndex(FormulaBox.CaretIndex);
        }

        /// <summary>
        /// InitializeComponent
        /// </summary>
        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")]
        public void InitializeComponent()
        {
            if (_contentLoaded)
            {
                return;
            }
            _contentLoaded = true;
            System.Uri resourceLocater = new System.Uri("/ICS_Application;component/chartlabels/labeleditor/labeleditordialog.xaml", System.UriKind.Relative);

            System.Windows.Application.LoadComponent(this, resourceLocater);
        }

        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")]
        [SuppressMessage("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal System.Delegate _CreateDelegate(System.Type delegateType, string handler)
        {
            return System.Delegate.CreateDelegate(delegateType, this, handler);
        }

        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")]
        [System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes")]
        [System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity")]
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)]
        [System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")]
        void System.Windows.Markup.IComponentConnector.Connect(int connectionId, object target)
        {
            switch (connectionId)
            {
                case 1:
                    this.NameBox = ((Microsoft.Windows.Controls.WatermarkTextBox)(target));
                    return;
                case 2:
                    this.FormulaBox = ((Microsoft.Windows.Controls.WatermarkTextBox)(target));
                    this.FormulaBox.GotKeyboardFocus += new System.Windows.Input.KeyboardFocusChangedEventHandler(this.FormulaBox_GotKeyboardFocus);
                    this.FormulaBox.PreviewKeyDown += new System.Windows.Input.KeyEventHandler(this.FormulaBox_PreviewKeyDown);
                    return;
                case 3:
                    this.FormulaPopup = ((System.Windows.Controls.Primitives.Popup)(target));
                    this.FormulaPopup.Opened += new System.EventHandler(this.FormulaPopup_Opened);
                    return;
                case 4:
                    this.SearchResults = ((System.Windows.Controls.ListBox)(target));
                    this.SearchResults.PreviewKeyDown += new System.Windows.Input.KeyEventHandler(this.SearchResults_KeyDown);
                    return;
                case 6:
                    ((System.Windows.Controls.Button)(target)).Click += new System.Windows.RoutedEventHandler(this.Preview_Click);
                    return;
            }
            this._contentLoaded = true;
        }

        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")]
        [System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes")]
        [System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity")]
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)]
        [System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")]
        void System.Windows.Markup.IStyleConnector.Connect(int connectionId, object target)
        {
            switch (connectionId)
            {
                case 5:
                    ((System.Windows.Controls.TextBlock)(target)).MouseDown += new System.Windows.Input.MouseButtonEventHandler(this.SearchResult_MouseDown);
                    break;
            }
        }

        [SuppressMessage("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")]
        internal WatermarkTextBox NameBox;

        [SuppressMessage("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")]
        internal WatermarkTextBox FormulaBox;

        [SuppressMessage("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")]
        internal System.Windows.Controls.Primitives.Popup FormulaPopup;

        [SuppressMessage("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")]
        internal System.Windows.Controls.ListBox SearchResults;

        private bool _contentLoaded;
    }
}
