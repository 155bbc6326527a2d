using System;
using System.Linq;
using System.Reflection;
using System.Windows.Controls;
using System.Windows.Data;

namespace BelreVo.Platform.Application.ICS.Application.UiExtensions
{
    public static class BindingExtensions
    {
        /// <summary>
        /// WPF does not support deep cloning a binding. 
        /// This function is necessary since a data binding can only be used once, and a binding must also be used on two elements for WPF to deep clone them using XAML Serialization.
        /// See http://stackoverflow.com/questions/2484733/how-to-clone-a-binding-in-wpf-winforms
        /// 
        /// Several fields from Binding are not implemented in this method because they have not been necessary yet for our implementation of bi-directional binding.
        /// </summary>
        /// <param name="originalBinding"></param>
        /// <returns></returns>
        public static Binding DeepClone(this Binding originalBinding)
        {
            //this method has to be updated if the version of WPF changes beyond 4.5
            var maxWpfVersion = new Version(4, 0, 0, 0);
            
            // First throws if PresentationFramework is not among the referenced assemblies.
            var mineWpfMinor = Assembly.GetExecutingAssembly().GetReferencedAssemblies().First(x => x.Name == "PresentationFramework").Version;

            if(mineWpfMinor > maxWpfVersion) //checking against 4.5 version because that is when Binding was updated 
            {
                throw new NotImplementedException("WPF 4.5 introduces additional fields to System.Windows.Data.Binding - this method should be updated to include the new fields.");
            }

            // Converter, ConverterParameter, FallbackValue and similar values are assigned by
            // reference and shared with the original binding.
            var newBinding = new Binding(){AsyncState = originalBinding.AsyncState,
                                           BindingGroupName = originalBinding.BindingGroupName,
                                           BindsDirectlyToSource = originalBinding.BindsDirectlyToSource,
                                           Converter = originalBinding.Converter,
                                           ConverterCulture = originalBinding.ConverterCulture,
                                           ConverterParameter = originalBinding.ConverterParameter,
                                           FallbackValue = originalBinding.FallbackValue,
                                           IsAsync = originalBinding.IsAsync,
                                           Mode = originalBinding.Mode,
                                           NotifyOnSourceUpdated = originalBinding.NotifyOnSourceUpdated,
                                           NotifyOnTargetUpdated = originalBinding.NotifyOnTargetUpdated,
                                           NotifyOnValidationError = originalBinding.NotifyOnValidationError,
                                           Path = originalBinding.Path,
                                           StringFormat = originalBinding.StringFormat,
                                           TargetNullValue = originalBinding.TargetNullValue,
                                           UpdateSourceExceptionFilter = originalBinding.UpdateSourceExceptionFilter,
                                           UpdateSourceTrigger = originalBinding.UpdateSourceTrigger,
                                           ValidatesOnDataErrors = originalBinding.ValidatesOnDataErrors,
                                           ValidatesOnExceptions = originalBinding.ValidatesOnExceptions,
                                           XPath = originalBinding.XPath
                                          };                                                                                                           
                                           
            // Source, RelativeSource and ElementName are mutually exclusive on a binding, so only
            // the first one set is copied, in that order of priority.
            if (originalBinding.Source != null)
            {
                newBinding.Source = originalBinding.Source;
            }
            else if (originalBinding.RelativeSource != null)
            {
                newBinding.RelativeSource = originalBinding.RelativeSource;
            }
            else
            {
                // ElementName is copied even when null, which leaves the clone with no explicit
                // source, like the original.
                newBinding.ElementName = originalBinding.ElementName;
            }

            foreach (var r in originalBinding.ValidationRules)
            {
                // Rule objects are shared with the original rather than copied.
                newBinding.ValidationRules.Add(r);
            }

            return newBinding;
        }
    }
}
