namespace BelreVo.Platform.Application.ICS.Application.Parameters.UI
{
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Data;
    using BelreVo.Platform.Application.ICS.Application.Converters;

    /// <summary>
    /// An <a href="http://msdn.microsoft.com/en-us/library/system.windows.controls.contentcontrol.aspx">ContentControl</a> that can
    /// encapsulate a <see cref="ParameterController"/>. 
    /// </summary>
    /// <remarks>
    /// Embed your <see cref="ParameterController"/> in the Content of this control. When the parameter allows the controller
    /// to be activated, it will display normally.  When the parameter is controlled by a different controller
    /// the embedded control will be disabled.
    /// </remarks>
    public class ParameterControllerDecorator : ContentControl
    {
        static ParameterControllerDecorator()
        {
            // Turns off focus for the decorator itself, so keyboard navigation passes straight to
            // the embedded controller instead of stopping on the wrapper.
            FocusableProperty.OverrideMetadata(typeof(ParameterControllerDecorator), new FrameworkPropertyMetadata(false));
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ParameterControllerDecorator"/> class.
        /// </summary>
        public ParameterControllerDecorator()
        {
            // The template is built in code and assigned per instance, so no style or resource
            // dictionary is needed for the decorator to render.
            Template = CreateTemplate();
        }

        private ControlTemplate CreateTemplate()
        {
            var invertConverter = new InvertBooleanConverter();

            var grid = new FrameworkElementFactory(typeof(Grid));

            var contentPresenter = new FrameworkElementFactory(typeof(ContentPresenter));
            // The binding has no explicit source, so it resolves "IsControlled" against the
            // inherited DataContext; the content is enabled only while no other controller owns
            // the parameter.
            contentPresenter.SetBinding(IsEnabledProperty, new Binding("IsControlled")
            {
                Converter = invertConverter
            });

            // The overlay shares the grid cell with the content and sits over it.
            var overlay = new FrameworkElementFactory(typeof(ParameterControllerOverlay));

            // Order matters: the overlay is appended last so it draws above the content presenter
            // in the same grid cell.
            grid.AppendChild(contentPresenter);
            grid.AppendChild(overlay);

            return new ControlTemplate(typeof(ParameterControllerDecorator))
            {
                VisualTree = grid
            };
        }
    }
}
