#region

using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Drawings;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
using BelreVo.Platform.Application.ICS.Model.Property;
using BelreVo.Platform.Application.ICS.Model.Serialization;
using log4net;
using Newtonsoft.Json;
using BelreVo.Platform.Application.ICS.Model.Property.Definition;

#pragma warning disable 1591

#endregion

namespace BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions
{
    /// <summary>
    /// This class maintains the tool configuration options to be used by the application.  A new set of default options for each tool can be added at runtime
    /// to represent the "new" default options, after the tool instance has been created.  In this case, we will use this default options collection
    /// unless the options have been explicitly modified for the tool being defined.
    /// </summary>
    public interface IDrawingToolConfigurationOptionService
    {
        /// <summary>
        /// Seeds the per-tool default options from saved application state before any defaults are
        /// requested.
        /// </summary>
        void InitializeDefaultOptionsFromApplicationState(State state,
            IStaticResourceManager staticResourceManager);

        /// <summary>
        /// This method identifies the set of default options that are valid with the equivalent instance of the tool to be used in the instance method below.
        /// </summary>
        IEnumerable<ConfigurationOption> GetDefaultOptions(DrawingTools toolType);

        /// <summary>
        /// Set the default configuration option copies used by application, independent of the default set in the drawing library file.
        /// </summary>
        void SetDefaultOptions(DrawingTools toolType,
            IEnumerable<ConfigurationOption> configOptions);

        /// <summary>
        /// Maps an option descriptor to the classification used to group it.
        /// </summary>
        ConfigurationOptionClassificationDescriptor GetOptionClassification(
            ConfigurationOptionDescriptor descriptor);

        /// <summary>
        /// In deserializing a drawing tool that is no longer present in the config service we ask the config service for a matching
        /// set options given a set of raw attribute properties (just a key-value pair dictionary).
        /// </summary>
        IEnumerable<ConfigurationOption> GenerateOptionsFromAlvatecChartAttributes(DrawingTools toolType, IDictionary<string, string> attributePairs, IEnumerable<ConfigurationOption> currentOptions);

        /// <summary>
        /// Generates attribute pairs from a set options.  This is used when serializing a drawing tool for the attribute bag pattern
        /// supported by our tools.
        /// </summary>
        IDictionary<string, string> GenerateAlvatecChartAttributesFromOptions(DrawingTools toolType, IEnumerable<ConfigurationOption> optionCollection);
    }
}
