using System;
using System.Windows;
using System.Windows.Controls;

using BelreVo.Platform.Application.ICS.General;

namespace BelreVo.Platform.Application.ICS.Application.Panes.Drawing
{
    /// <summary>
    /// Selects item data templates based on given type.
    /// </summary>
    public sealed class DataValueDataTemplateSelector : DataTemplateSelector
    {
        /// <summary>
        /// Template to use when the type is null or unsupported.
        /// </summary>
        public DataTemplate NotSupportedTemplate { get; set; }

        /// <summary>
        /// Template to use when the type is a date.
        /// </summary>
        public DataTemplate DateTemplate { get; set; }

        /// <summary>
        /// Template to use when the type is a date-time.
        /// </summary>
        public DataTemplate DateTimeTemplate { get; set; }

        /// <summary>
        /// Template to use when the type is a float.
        /// </summary>
        public DataTemplate FloatTemplate { get; set; }

        /// <summary>
        /// Template to use when the type is a string.
        /// </summary>
        public DataTemplate StringTemplate { get; set; }

        /// <summary>
        /// Template to use when the type is an int.
        /// </summary>
        public DataTemplate IntTemplate { get; set; }

        /// <summary>
        /// When implemented in a derived class, returns a DataTemplate based on custom logic.
        /// </summary>
        /// <param name="item">The data object for which to select the template.</param>
        /// <param name="container">The data-bound object.</param>
        /// <returns>Returns based on given type selected item data template.</returns>
        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            // A null item is handled before the cast, since unboxing null to DataType would throw.
            if (item == null)
            {
                return NotSupportedTemplate;
            }

            // The item is expected to be a boxed DataType; any other type makes this cast throw
            // rather than fall to the default branch.
            switch ((DataType)item)
            {
                case DataType.String:
                    return StringTemplate;
                case DataType.Int:
                    return IntTemplate;
                case DataType.Float:
                    return FloatTemplate;
                case DataType.DateTime:
                    return DateTimeTemplate;
                case DataType.Date:
                    return DateTemplate;
                // Invalid and any other unlisted value show the not-supported template.
                default:
                    return NotSupportedTemplate;
            }
        }
    }
}
