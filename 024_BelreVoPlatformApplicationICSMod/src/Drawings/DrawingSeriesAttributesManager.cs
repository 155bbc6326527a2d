using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    /// <summary>
    /// Class for handling user and build attributes
    /// </summary>
    public class DrawingSeriesAttributesManager : AttributesManager
    {
        /// <summary>
        /// ICS Drawing which attribute manager is managing
        /// </summary>
        private readonly DrawingSeries _drawingSeries;

        /// <summary>
        /// Service for generating option collections
        /// </summary>
        private readonly IDrawingToolConfigurationOptionService _configurationOptionService;

        /// <summary>
        /// Attributes of <paramref name="drawingSeries"/> are turned into its tool's options by
        /// <paramref name="configurationOptionService"/>; like a series' manager, no attribute is
        /// dispatched to a modelled property.
        /// </summary>
        public DrawingSeriesAttributesManager(ICS_State state, DrawingSeries drawingSeries, IDrawingToolConfigurationOptionService configurationOptionService)
            : base(state, drawingSeries, new ChartBasicObjects.Attribute.AttributeDispatcher<ICS_Series>(
                drawingSeries, new Dictionary<string, ChartBasicObjects.Attribute.AttributeDispatchInfo<ICS_Series>>()))
        {
            Contract.Requires(configurationOptionService != null);
            _drawingSeries = drawingSeries;
            _configurationOptionService = configurationOptionService;
        }

        #region Attribute Operations

        /// <summary>
        /// Sets a drawing's attribute
        /// </summary>
        /// <param name="attrName">Name of attribute to set</param>
        /// <param name="attrValue">Attribute value</param>
        public override void ChangeUserAttribute(string attrName, string attrValue)
        {
            Contract.Requires(!String.IsNullOrWhiteSpace(attrName));
            Contract.Requires(attrValue != null);
            
            var userAttrs = new Dictionary<string, string> {{attrName, attrValue}};

            SetUserAttributes(userAttrs);
        }

        /// <summary>
        /// Sets a drawing's build attribute
        /// </summary>
        /// <param name="attrName">Name of attribute to set</param>
        /// <param name="attrValue">Attribute value</param>
        public override void ChangeBuildAttribute(string attrName, string attrValue)
        {
            // Build and user attributes are not kept apart. Both end up as configuration options
            // on the drawing.
            this.ChangeUserAttribute(attrName, attrValue);
        }

        /// <summary>
        /// Sets a drawing's user attributes (from a dictionary)
        /// </summary>
        /// <param name="userAttrs">Attributes as a dictionary</param>
        public override void SetUserAttributes(Dictionary<string, string> userAttrs)
        {
            Contract.Requires(userAttrs != null);

            // The current options are passed in so that attributes missing from userAttrs keep
            // their present values instead of falling back to defaults.
            IEnumerable<ConfigurationOption> options = _configurationOptionService.GenerateOptionsFromAlvatecChartAttributes(_drawingSeries.DrawingData.ToolType, userAttrs, _drawingSeries.GetConfigurationOptions());

            _drawingSeries.ApplyConfigurationOptions(options);
        }

        /// <summary>
        /// Sets a drawing's build attributes (from a dictionary)
        /// </summary>
        /// <param name="buildAttrs">Attributes as a dictionary</param>
        public override void SetBuildAttributes(Dictionary<String, String> buildAttrs)
        {
            this.SetUserAttributes(buildAttrs);
        }

        /// <summary>
        /// Attempts to get an attribute to see if it is a built-in attribute or not
        /// </summary>
        /// <param name="attrName"> attribute to get</param>
        /// <param name="attrValue"> attribute value (if attribute found)</param>
        /// <param name="inStyle"> style flag</param>
        /// <param name="inBuild"> build flag</param>
        /// <param name="inUser"> user flag</param>
        public override bool TryGetAttributeValue(string attrName, out string attrValue, bool inStyle, bool inBuild, bool inUser)
        {
            // User attributes come from the drawing's configuration options, so the base lookup is
            // called with inUser false to avoid a second, stale user lookup.
            if (inUser && this.TryGetAttributeValueFromOptionCollection(attrName, out attrValue))
            {
                return true;
            }

            return base.TryGetAttributeValue(attrName, out attrValue, inStyle, inBuild, false);
        }

        /// <summary>
        /// Attempts to get an attribute to see if it is a build-in from the attribute list
        /// </summary>
        /// <param name="attrName">Name of attribute</param>
        /// <param name="attrValue">Value of attribute</param>
        private bool TryGetAttributeValueFromOptionCollection(string attrName, out string attrValue)
        {
            // The attributes are regenerated from the options on every call, so each lookup
            // reflects the latest option changes but costs a full conversion.
            var attributes = _configurationOptionService.GenerateAlvatecChartAttributesFromOptions(_drawingSeries.DrawingData.ToolType, _drawingSeries.DrawingData.GetConfigurationOptions());

            return attributes.TryGetValue(attrName, out attrValue);
        }

        /// <summary>
        /// get a list's build attributes
        /// </summary>
        public override IList<String> GetBuildAttributes()
        {
            return this.GetUserAttributes();
        }

        /// <summary>
        /// Gets the drawing's user attributes as a string list
        /// </summary>
        public override IList<String> GetUserAttributes()
        {
            var attributes = _configurationOptionService.GenerateAlvatecChartAttributesFromOptions(_drawingSeries.DrawingData.ToolType, _drawingSeries.DrawingData.GetConfigurationOptions());
            // The attribute list is rebuilt from the options on each call, so it always matches
            // the drawing's current state.
            return FdsChartUtilities.GenerateAttributeList(attributes).ToList();
        }
        #endregion Attribute Operations
    }    
}
