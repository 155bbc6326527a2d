using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General.Drawings;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions.Serialization
{
    /// <summary>
    /// Extension helpers that move the default configuration options of every drawing tool to and
    /// from one JSON object keyed by drawing tool.
    /// </summary>
    public static class ConfigurationOptionSerializationHelper
    {
        /// <summary>
        /// Deserializes a configuration option and sets it as the default
        /// selected configuration option.
        /// 
        /// If the configuration option is not defined on the drawing tool
        /// nothing will be changed.
        /// 
        /// If the configuration option's value is not valid for the configuration
        /// option the default value will be used.
        /// </summary>
        public static void DeserializeConfigurationOptionsAndSetAsDefault(this IDrawingToolConfigurationOptionService configurationOptionService, string configurationOptionJson)
        {
            Contract.Requires(configurationOptionService != null);
            Contract.Requires(configurationOptionJson != null);

            // Reading registers fewer enum converters than writing does; the option converter here
            // must accept whatever form the writer gives the option enums.
            JsonConverter[] jsonConverters = 
            {
                new ConfigurationOptionJsonConverter(),
                new EnumTypeDescriptionJsonConverter<DrawingTools>(), 
            };

            Dictionary<DrawingTools, IEnumerable<ConfigurationOption>> drawingToolConfigurationOptions 
                = JsonConvert.DeserializeObject<Dictionary<DrawingTools, IEnumerable<ConfigurationOption>>>(configurationOptionJson, jsonConverters);

            // Only tools present in the JSON are touched; defaults of tools absent from it stay as
            // they are.
            foreach(var drawingToolConfigOption in drawingToolConfigurationOptions)
            {
                configurationOptionService.SetDefaultOptions(drawingToolConfigOption.Key, drawingToolConfigOption.Value);
            }
        }

        /// <summary>
        /// Serializes the currently selected default configuration options
        /// for all drawing tools, as defined in <see cref="IDrawingToolConfigurationOptionService"/>.
        /// </summary>
        public static string SerializeDefaultConfigurationOptions(this IDrawingToolConfigurationOptionService configurationOptionService, bool prettyPrint = true)
        {
            Contract.Requires(configurationOptionService != null);

            Dictionary<DrawingTools, IEnumerable<ConfigurationOption>> drawingToolConfigurationOptions
                = new Dictionary<DrawingTools, IEnumerable<ConfigurationOption>>();

            // Tools whose default option list is empty are left out, so reading the output back
            // never calls SetDefaultOptions for them.
            foreach (DrawingTools drawingTool in System.Enum.GetValues(typeof(DrawingTools)))
            {
                IEnumerable<ConfigurationOption> configurationOptions = configurationOptionService.GetDefaultOptions(drawingTool);
                // GetDefaultOptions must not return null for any tool, or Any throws here.
                if (configurationOptions.Any())
                {
                    drawingToolConfigurationOptions[drawingTool] = configurationOptions;
                }
            }

            JsonConverter[] jsonConverters =
            {
                new ConfigurationOptionJsonConverter(),
                new EnumTypeDescriptionJsonConverter<DrawingTools>(),
                new EnumTypeDescriptionJsonConverter<ConfigurationOptionType>(),
                new EnumTypeDescriptionJsonConverter<ExtendLineDirection>(),
                new EnumTypeDescriptionJsonConverter<SeriesColorMode>(),
                new EnumTypeDescriptionJsonConverter<FibonacciLabels>(),
            };

            var formatting = prettyPrint ? Formatting.Indented : Formatting.None;
            return JsonConvert.SerializeObject(drawingToolConfigurationOptions, formatting, jsonConverters);
        }
    }
}
