using System;
using System.ComponentModel.Composition.Hosting;
using System.Linq;
using System.Resources;
using System.Windows;

using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.SystemWidePreferences;

using log4net;

#pragma warning disable CS1591

namespace BelreVo.Platform.Application.ICS.Application.Infrastructure
{
    /// <summary>
    /// Attachable <see cref="DependencyProperty"/> compatible value to store the default model builder ResX locator.
    /// </summary>
    public static class Resx
    {
        /// <summary>
        /// Gets the <see cref="Resx" /> default property declaration to store to associate with the root object.
        /// </summary>
        /// <remarks>
        /// Use this as a function to locate the ResX file.
        /// </remarks>
        public static readonly DependencyProperty DefaultProperty =
            DependencyProperty.RegisterAttached(
                "Default",
                typeof (Type),
                typeof (Resx),
                new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.Inherits));

        
        /// <summary>
        /// Inherited down the visual tree, so setting it on a root gives every descendant a default
        /// resource type.
        /// </summary>
        public static Type GetDefault(DependencyObject obj)
        {
            return (Type) obj.GetValue(DefaultProperty);
        }

        public static void SetDefault(DependencyObject obj, Type value)
        {
            obj.SetValue(DefaultProperty, value);
        }
    }

    /// <summary>
    /// Markup extension to retrieve a build resource lookup value.
    /// </summary>
    public class ResxResourceExtension : System.Windows.Markup.MarkupExtension
    {
        #region Private Static Fields

        /// <summary>
        /// Shared by all instances and filled on the first construction only; later instances reuse
        /// it, so the culture source is fixed after that.
        /// </summary>
        private static ISystemWidePreferences _systemWidePreferences;

        #endregion

        /// <summary>
        /// Gets or sets the resource container type.
        /// </summary>
        /// <remarks>
        /// This has precedence over <see cref="Resx.DefaultProperty"/>.
        /// </remarks>
        public Type Type { get; set; }
        
        /// <summary>
        /// Gets or sets the key of the resource to retrieve.
        /// </summary>
        public string Key { get; set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="ResxResourceExtension" /> class.
        /// </summary>
        public ResxResourceExtension()
        {
            // The check and assignment are not locked; two threads constructing at once could each
            // build a container, and the last one assigned is kept.
            if (_systemWidePreferences == null)
            {
                // Composes only the assembly that holds SystemWidePreferences; GetExportedValue
                // throws if that assembly has no single ISystemWidePreferences export.
                var container = new CompositionContainer(new OptimizedAssemblyCatalog(typeof(SystemWidePreferences).Assembly));
                _systemWidePreferences = container.GetExportedValue<ISystemWidePreferences>();
            }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ResxResourceExtension" /> class.
        /// </summary>
        /// <param name="key">
        /// The resource key to locate.
        /// </param>
        /// <exception cref="ArgumentNullException">
        /// Invalid <paramref name="key"/>.
        /// </exception>
        public ResxResourceExtension(string key) : this()
        {
            if (key == null)
            {
                throw new ArgumentNullException("key");
            }

            Key = key;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ResxResourceExtension" /> class.
        /// </summary>
        /// <param name="type">
        /// The resource container type.
        /// </param>
        /// <param name="key">
        /// The resource key to locate.
        /// </param>
        /// <exception cref="ArgumentNullException">
        /// Either of the input parameters are null.
        /// </exception>
        public ResxResourceExtension(Type type, string key) : this()
        {
            if (type == null)
            {
                throw new ArgumentNullException("type");
            }

            if (key == null)
            {
                throw new ArgumentNullException("key");
            }

            Type = type;
            Key = key;
        }

        #region Overrides of MarkupExtension
        /// <inheritdoc/>
        public override object ProvideValue(
                IServiceProvider serviceProvider)
        {
            // A MultiBinding re-evaluates when the inherited Resx.Default value arrives, which a
            // single value fetched now could not do.
            return new System.Windows.Data.MultiBinding
            {
                Bindings =
                {
                    new System.Windows.Data.Binding
                    {
                        // The binding order fixes the converter's array: 0 is the local Type, 1 is
                        // the Key, 2 is the inherited default type.
                        Source = Type
                    },
                    new System.Windows.Data.Binding
                    {
                        Source = Key
                    },
                    new System.Windows.Data.Binding
                    {
                        RelativeSource = System.Windows.Data.RelativeSource.Self,
                        Path = new System.Windows.PropertyPath(Resx.DefaultProperty)
                    }
                },
                Mode = System.Windows.Data.BindingMode.OneWay,
                Converter = new ResxConverter(),
                ConverterCulture = _systemWidePreferences.UserCulture
            }.ProvideValue(serviceProvider);
        }

        /// <summary>Internal converter to return the resource value.</summary>
        private class ResxConverter : System.Windows.Data.IMultiValueConverter
        {
            /// <summary>
            /// Logging instance.
            /// </summary>
            private static readonly ILog Log = LogManager.GetLogger(typeof(ResxConverter));

            /// <summary>
            /// Converts source values to a value for the binding target. The data binding engine calls this method when it propagates the
            ///                     values from source bindings to the binding target.
            /// </summary>
            /// <returns>
            /// A converted value. If the method returns null, the valid null value is used.  A return value of
            ///                             <see cref="T:System.Windows.DependencyProperty"/>.<see cref="F:System.Windows.DependencyProperty.UnsetValue"/> indicates that
            ///                             the converter did not produce a value, and that the binding will use the <see
            ///                             cref="T:System.Windows.Data.BindingBase"/>.<see cref="P:System.Windows.Data.BindingBase.FallbackValue"/> if it is available, or
            ///                             else will use the default value.  A return value of <see cref="T:System.Windows.Data.Binding"/>.<see
            ///                             cref="F:System.Windows.Data.Binding.DoNothing"/> indicates that the binding does not transfer the value or use the <see
            ///                             cref="T:System.Windows.Data.BindingBase"/>.<see cref="P:System.Windows.Data.BindingBase.TargetNullValue"/> or <see
            ///                             cref="T:System.Windows.Data.BindingBase"/>.<see cref="P:System.Windows.Data.BindingBase.FallbackValue"/> values.
            /// </returns>
            /// <param name="values">
            /// The array of values that the source bindings in the <see cref="T:System.Windows.Data.MultiBinding"/> produce. The value <see
            ///                             cref="F:System.Windows.DependencyProperty.UnsetValue"/> indicates that the source binding has no value to provide for conversion. 
            ///                         
            /// </param>
            /// <param name="targetType">
            /// The type of the binding target property. 
            ///                         
            /// </param>
            /// <param name="parameter">
            /// The converter parameter to use. 
            ///                         
            /// </param>
            /// <param name="culture">
            /// The culture to use in the converter. 
            ///                         
            /// </param>
            public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
            {
                // invalid conversion values?
                if (values == null)
                {
                    Log.WarnFormat("{{{0}}}: Invalid input value; value array is null", this);
                    return DependencyProperty.UnsetValue;
                }
                // Exactly three values are needed; other counts come only from a different
                // MultiBinding and are rejected.
                if (values.Length != 3)
                {
                    Log.WarnFormat("{{{0}}}: Invalid input value; expected array of length 3, got length {1}", this, values.Length);
                    return DependencyProperty.UnsetValue;
                }
                // At least one of the local Type and the inherited default must be set; the local
                // Type wins when both are.
                if (values[0] == null && values[2] == null)
                {
                    Log.DebugFormat("{{{0}}}: Invalid input value; null builder types.", this);
                    return DependencyProperty.UnsetValue;
                }
                // A non-Type value is rejected even when the other slot holds a valid Type.
                if ((values[0] != null && !(values[0] is Type)) || (values[2] != null && !(values[2] is Type)))
                {
                    Log.WarnFormat("{{{0}}}: Invalid input value; unknown builder type. Local='{1}', Default='{2}'", this, values[0] ?? "(null)", values[2] ?? "(null)");
                    return DependencyProperty.UnsetValue;
                }
                if (!(values[1] is string))
                {
                    Log.WarnFormat("{{{0}}}: Invalid input value; incorrect key type. Expected='{1}', Actual='{2}'", this, typeof(string), values[1] == null ? (object)"(null)" : values[1].GetType());
                    return DependencyProperty.UnsetValue;
                }
                if (targetType == null)
                {
                    Log.WarnFormat("{{{0}}}: Target type is null", this);
                    return DependencyProperty.UnsetValue;
                }

                // retrieve the type and key for the resource
                var type = (Type) (values[0] ?? values[2]);
                // The key is known to be a non-null string by the check above; an empty key
                // reaches the lookup unchanged.
                var key = (string) values[1];
                
                // find the resource manager for the type
                ResourceManager resourceManager = null;
                try
                {
                    var bindingFlags =
                            System.Reflection.BindingFlags.Static
                            | System.Reflection.BindingFlags.Public
                            | System.Reflection.BindingFlags.NonPublic;
                    // Looks up the static ResourceManager property that ResX-generated classes
                    // expose; a type without it gives a null property, and the
                    // NullReferenceException is caught below.
                    resourceManager = (ResourceManager) type
                                       .GetProperty("ResourceManager", bindingFlags)
                                       .GetValue(null, null);
                }
                catch (Exception ex)
                {
                    Log.Error(string.Format("{{{0}}}: Failed to retrieve resource manager", this), ex);
                    return DependencyProperty.UnsetValue;
                }

                // return the resource
                object value = null;
                try
                {
                    // The culture comes from ConverterCulture, the user's preference, not the UI
                    // thread's culture; ResourceManager falls back to the neutral resources if the
                    // culture lacks the key.
                    value = resourceManager.GetObject(key, culture);
                }
                catch (MissingManifestResourceException mmrex)
                {
                    Log.Error(string.Format("{{{0}}}: Failed to retrieve resource", this), mmrex);
                    return DependencyProperty.UnsetValue;
                }
                catch (MissingSatelliteAssemblyException msaex)
                {
                    Log.Error(string.Format("{{{0}}}: Failed to retrieve resource", this), msaex);
                    return DependencyProperty.UnsetValue;
                }

                // A missing key gives null, not an exception, so this is where unknown keys are
                // reported.
                if (value == null)
                {
                    Log.WarnFormat("{{{0}}}: Resource with key '{1}' does not exist in '{2}'", this, key, type);
                    return DependencyProperty.UnsetValue;
                }
                // A value of the wrong type for the target, such as an image for a text property,
                // is refused instead of failing inside WPF.
                if (!targetType.IsAssignableFrom(value.GetType()))
                {
                    const string Message =
                        "{{{0}}}: Resource '{1}' from '{2}' is the wrong type; Expected='{3}', Actual='{4}'";
                    Log.WarnFormat(Message, this, key, type, targetType, value.GetType());
                    return DependencyProperty.UnsetValue;
                }
                return value;
            }

            /// <summary>
            /// Converts a binding target value to the source binding values.
            /// </summary>
            /// <returns>
            /// An array of values that have been converted from the target value back to the source values.
            /// </returns>
            /// <param name="value">
            /// The value that the binding target produces.
            /// </param>
            /// <param name="targetTypes">
            /// The array of types to convert to. The array length indicates the number and types of values that are suggested for the method to
            ///                             return.
            /// </param>
            /// <param name="parameter">
            /// The converter parameter to use.
            /// </param>
            /// <param name="culture">
            /// The culture to use in the converter.
            /// </param>
            public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
            {
                // The binding is one-way, so conversion back never happens.
                return null;
            }
        }
        #endregion
    }
}
