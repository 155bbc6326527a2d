/*
 * MEF contract names and import attributes that tell apart two IServiceProvider imports.
 * UIServices and ModelServices are the full name of IServiceProvider with a "+UI" or "+Model"
 * suffix, giving System.IServiceProvider+UI and System.IServiceProvider+Model. The two protocol
 * factory names are plain fixed strings.
 */
using System;
using System.ComponentModel.Composition;

namespace BelreVo.Platform.Application.ICS.General.Composition
{
    public static class CompositionContracts
    {
        public static readonly string UIServices = typeof(IServiceProvider).FullName + "+UI";
        public static readonly string ModelServices = typeof(IServiceProvider).FullName + "+Model";

        public static readonly string TorvozoProtocolFactory = "IServiceProtocolFactory+Torvozo";
        public static readonly string RunAppProtocolFactory = "IServiceProtocolFactory+RunApp";
    }

    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field | AttributeTargets.Parameter, AllowMultiple = false, Inherited = false)]
    public class UIServicesAttribute : ImportAttribute
    {
        /// <summary>
        /// MEF matches this import only to an export with the same contract name and the
        /// IServiceProvider contract type.
        /// </summary>
        public UIServicesAttribute()
            : base(CompositionContracts.UIServices, typeof(IServiceProvider))
        {
        }
    }

    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field | AttributeTargets.Parameter, AllowMultiple = false, Inherited = false)]
    public class ModelServicesAttribute : ImportAttribute
    {
        /// <summary>
        /// Same as UIServicesAttribute, but for the Model contract name.
        /// </summary>
        public ModelServicesAttribute()
            : base(CompositionContracts.ModelServices, typeof(IServiceProvider))
        {
        }
    }
}
