/*
 * Reads one toolbar component definition from a JSON token into a map keyed by the PARAM_ names.
 * Any key absent from the JSON is stored as null. GetParametersMap then drops those null entries,
 * so the factory applies only the parameters the definition actually gave.
 */
using BelreVo.Utilities.Atlas;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Collections.Generic;

namespace BelreVo.Platform.Browser.Toolbar
{
   /// <summary>
   /// Encapsulates a set of parameters from a JSON component definition. 
   /// Determines what parameters are used to set behavior of the components 
   /// <see cref="IToolbarComponent"/>.
   /// </summary>
   public class ToolbarComponentDefinition
   {
      /// <summary>
      /// These strings serve both as JSON property names and as the keys that
      /// ToolbarComponentFactory switches on.
      /// </summary>
      internal const string PARAM_NAME = "Name";
      internal const string PARAM_ID = "Id";
      internal const string PARAM_WIDTH = "Width";
      internal const string PARAM_HORIZONTALALIGNMENT = "HorizontalAlignment";
      internal const string PARAM_WIDGETARGS = "WidgetArgs";
      internal const string PARAM_QUICKACTIONITEMS = "QuickActionItems";
      internal const string PARAM_SOURCEFORMAT = "SourceFormat";
      internal const string PARAM_SOURCE = "Source";
      internal const string PARAM_HOVERSOURCE = "HoverSource";
      internal const string PARAM_PRESSEDSOURCE = "PressedSource";
      internal const string PARAM_DISABLEDSOURCE = "DisabledSource";
      internal const string PARAM_TOOLTIPINFO = "ToolTipInfo";

      private Dictionary<string, object> parameters;

      public ToolbarComponentDefinition(JToken jToken)
      {
         parameters = new Dictionary<string, object>();
         parameters[PARAM_NAME] = (string)jToken[PARAM_NAME];
         parameters[PARAM_ID] = (string)jToken[PARAM_ID];
         // Read as a nullable double. For example, "Width": 150 is stored as 150.0, and a missing
         // Width is stored as null.
         parameters[PARAM_WIDTH] = jToken.Value<double?>(PARAM_WIDTH);
         parameters[PARAM_HORIZONTALALIGNMENT] = (string)jToken[PARAM_HORIZONTALALIGNMENT];
         parameters[PARAM_WIDGETARGS] = (jToken[PARAM_WIDGETARGS] as JArray).ToStringArray();
         parameters[PARAM_QUICKACTIONITEMS] = (string)jToken[PARAM_QUICKACTIONITEMS];
         parameters[PARAM_SOURCEFORMAT] = (string)jToken[PARAM_SOURCEFORMAT];
         parameters[PARAM_SOURCE] = (string)jToken[PARAM_SOURCE];
         parameters[PARAM_HOVERSOURCE] = (string)jToken[PARAM_HOVERSOURCE];
         parameters[PARAM_PRESSEDSOURCE] = (string)jToken[PARAM_PRESSEDSOURCE];
         parameters[PARAM_DISABLEDSOURCE] = (string)jToken[PARAM_DISABLEDSOURCE];
         parameters[PARAM_TOOLTIPINFO] = (string)jToken[PARAM_TOOLTIPINFO];
      }

      /// <summary>
      /// Builds a fresh map on each call, so changes to the result do not affect this definition.
      /// For { "Name": "AddressBar" } the result holds only the Name entry.
      /// </summary>
      public Dictionary<string, object> GetParametersMap()
      {
         Dictionary<string, object> parameterMap = new Dictionary<string, object>();
         foreach (KeyValuePair<string, object> parameter in parameters)
         {
            if (parameter.Value != null)
            {
               parameterMap.Add(parameter.Key, parameter.Value);
            }
         }
         return parameterMap;
      }

      /// <summary>
      /// Returns null if Name was missing or not a string.
      /// </summary>
      public string Name
      {
         get
         {
            return parameters[PARAM_NAME] as string;
         }
      }

      public string HorizontalAlignment
      {
         get
         {
            return parameters[PARAM_HORIZONTALALIGNMENT] as string;
         }
      }

      public string ID
      {
         get
         {
            return parameters[PARAM_ID] as string;
         }
      }
   }
}
