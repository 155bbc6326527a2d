/*
 * Turns a JSON configuration into toolbar components. The configuration is parsed into
 * definitions. Each definition's Name selects a component type, and its other parameters are
 * applied through the component's Properties setters. Components that cannot be created or
 * configured are logged and skipped, so they never reach the toolbar; an error outside that
 * per-component step fails the whole call. Tab order is set so left-side components count up from
 * the start and right-aligned ones count down from the end. Widget controls follow later changes
 * to LocalExchange through a private event.
 */
using BelreVo.Interop.DataService;
using BelreVo.Utilities.Atlas;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Input;

namespace BelreVo.Platform.Browser.Toolbar
{
   //assembles a customized toolbar based on given definitions
   public class ToolbarComponentFactory
   {
      public ToolbarComponentFactory(string localExchange)
      {
         _localExchange = localExchange;
      }

      private string _localExchange = null;
      /// <summary>
      /// Setting the value notifies every widget control created so far, so an exchange change
      /// reaches existing widgets.
      /// </summary>
      public string LocalExchange
      {
         get
         {
            return _localExchange;
         }
         set
         {
            _localExchange = value;
            if (LocalExchangeChanged != null)
            {
               LocalExchangeChanged(_localExchange);
            }
         }
      }

      //event fired when LocalExchange changes value
      private event Action<string> LocalExchangeChanged;

      /// <summary>
      /// Any exception here, such as malformed JSON or a missing Definitions array, is rethrown as
      /// a ToolbarComponentException. The per-component errors are already absorbed inside Create.
      /// </summary>
      public List<IToolbarComponent> CreateComponents(BrowserWindow browser, string configString)
      {
         List<IToolbarComponent> toolbarComponents = new List<IToolbarComponent>();
         try
         {
            List<ToolbarComponentDefinition> componentDefinitions = GetComponentDefinitions(configString);
            int leftCounter = 1;
            // Right-aligned components take tab indexes from the total definition count downward.
            // For example, with three definitions in the order left, right, left, the tab indexes
            // are 1, 3 and 2. Skipped components still count toward the total.
            int rightCounter = componentDefinitions.Count;
            foreach (ToolbarComponentDefinition componentDefinition in componentDefinitions)
            {
               IToolbarComponent toolbarComponent = Create(browser, componentDefinition);
               if (toolbarComponent != null)
               {
                  // Only an exact, case-sensitive "Right" counts as right-aligned; anything else,
                  // including null, takes the next left index.
                  int tabIndex = componentDefinition.HorizontalAlignment != null && componentDefinition.HorizontalAlignment.Equals("Right") ? rightCounter-- : leftCounter++;
                  if (toolbarComponent is UIElement toolbarComponentUIElement)
                  {
                     KeyboardNavigation.SetTabIndex(toolbarComponentUIElement, tabIndex);
                     // Local mode keeps Tab movement inside each component's own children, in
                     // their own tab order.
                     KeyboardNavigation.SetTabNavigation(toolbarComponentUIElement, KeyboardNavigationMode.Local);
                  }
                  toolbarComponents.Add(toolbarComponent);
               }
            }
            return toolbarComponents;
         }
         catch (Exception e)
         {
            throw new ToolbarComponentException("Unable to assemble toolbar components", e);
         }
      }

      private static List<ToolbarComponentDefinition> GetComponentDefinitions(string configString)
      {
         // Expects a top-level object with a "Definitions" array. Each array element becomes one
         // definition, kept in array order.
         var definitions = JObject.Parse(configString);
         if (definitions == null)
         {
            throw new ToolbarComponentException("Failed to parse component definitions");
         }
         JArray definitionsArray = definitions["Definitions"] as JArray;
         if (definitionsArray == null)
         {
            throw new ToolbarComponentException("Failed to get 'Definitions' from component definitions object");
         }
         List<ToolbarComponentDefinition> componentDefinitions = new List<ToolbarComponentDefinition>();
         foreach (JToken jToken in definitionsArray)
         {
            componentDefinitions.Add(new ToolbarComponentDefinition(jToken));
         }
         return componentDefinitions;

      }

      /// <summary>
      /// Returns null for an unknown Name, or when any step throws. CreateComponents then leaves
      /// that entry out.
      /// </summary>
      private IToolbarComponent Create(BrowserWindow browser, ToolbarComponentDefinition definition)
      {
         try
         {
            IToolbarComponent component = GetToolbarComponentInstance(browser, definition.Name);
            if (component == null)
            {
               return component;
            }
            SetParametersFromDefinition(component, definition.GetParametersMap());
            // This runs after the parameters are applied, so an explicit Id wins. Without one, the
            // ID falls back to the definition Name, for example "AddressBar".
            if (component.ID == null)
            {
               component.ID = definition.Name;
            }
            return component;
         }
         catch (NotSupportedException e)
         {
            Log.Error("Tried to access a property that the component does not support", e);
            return null;
         }
         catch (Exception e)
         {
            Log.Error("Failed to create browser toolbar component", e);
            return null;
         }
      }

      /// <summary>
      /// Each non-null parameter goes to the matching setter. Id is assigned to the component
      /// directly, not through Properties. A setter the component does not override throws
      /// NotSupportedException, which aborts the remaining parameters. Keys with no matching case
      /// are ignored.
      /// </summary>
      private static void SetParametersFromDefinition(IToolbarComponent component, Dictionary<string, object> parameters)
      {
         foreach (KeyValuePair<string, object> parameter in parameters)
         {
            switch (parameter.Key)
            {
               //if parameter name is id, set the property value with value
               case ToolbarComponentDefinition.PARAM_ID:
                  component.ID = parameter.Value as string;
                  break;

               case ToolbarComponentDefinition.PARAM_NAME:
                  component.Properties.SetName(parameter.Value as string);
                  break;

               case ToolbarComponentDefinition.PARAM_WIDTH:
                  // The JSON reader stores Width as a nullable double, so this converts the boxed
                  // value back to a double.
                  component.Properties.SetWidth(Convert.ToDouble(parameter.Value));
                  break;

               case ToolbarComponentDefinition.PARAM_HORIZONTALALIGNMENT:
                  component.Properties.SetHorizontalAlignment(parameter.Value as string);
                  break;

               case ToolbarComponentDefinition.PARAM_WIDGETARGS:
                  component.Properties.SetWidgetArgs(parameter.Value as string[]);
                  break;

               case ToolbarComponentDefinition.PARAM_QUICKACTIONITEMS:
                  component.Properties.SetQuickActionItems(parameter.Value as string);
                  break;

               case ToolbarComponentDefinition.PARAM_SOURCEFORMAT:
                  component.Properties.SetSourceFormat(parameter.Value as string);
                  break;

               case ToolbarComponentDefinition.PARAM_SOURCE:
                  component.Properties.SetSource(parameter.Value as string);
                  break;

               case ToolbarComponentDefinition.PARAM_HOVERSOURCE:
                  component.Properties.SetHoverSource(parameter.Value as string);
                  break;

               case ToolbarComponentDefinition.PARAM_PRESSEDSOURCE:
                  component.Properties.SetPressedSource(parameter.Value as string);
                  break;

               case ToolbarComponentDefinition.PARAM_DISABLEDSOURCE:
                  component.Properties.SetDisabledSource(parameter.Value as string);
                  break;

               case ToolbarComponentDefinition.PARAM_TOOLTIPINFO:
                  component.Properties.SetToolTipInfo(parameter.Value as string);
                  break;

               default:
                  break;
            }
         }
      }

      //given an IToolbarComponent name, return an instance of that object
      protected virtual IToolbarComponent GetToolbarComponentInstance(BrowserWindow browser, string componentName)
      {
         // Names match case-sensitively against ToolbarComponentNames. StopRefreshButtons and
         // StopReloadButtons build the same control type with different refresh types. Any other
         // name yields null. The method is virtual, so subclasses can supply their own instances.
         switch (componentName)
         {
            case ToolbarComponentNames.ADDRESS_BAR:
               return new AddressBar(browser);
            case ToolbarComponentNames.BACK_FORWARD_BUTTONS:
               return new BackForwardButtons(browser);
            case ToolbarComponentNames.USER_BUTTON:
               return new UserButton(browser);
            case ToolbarComponentNames.ID_WIDGET:
               return CreateWidgetControl(browser);
            case ToolbarComponentNames.QUICK_ACTION_BUTTON:
               return new QuickActionButton(browser);
            case ToolbarComponentNames.STOP_REFRESH_BUTTONS:
               return new StopRefreshButtons(browser, RefreshType.REFRESH);
            case ToolbarComponentNames.STOP_RELOAD_BUTTONS:
               return new StopRefreshButtons(browser, RefreshType.RELOAD);
            default:
               return null;
         }
      }

      /// <summary>
      /// Subscribes the new widget to LocalExchangeChanged, so later LocalExchange assignments
      /// update it. Promise functions are registered only when a browser window exists.
      /// </summary>
      protected virtual IdWidgetControl CreateWidgetControl(BrowserWindow browser)
      {
         var symbolsObservable = GetSymbolsObservable(browser);
         var widgetControl = new IdWidgetControl(symbolsObservable, LocalExchange);
         LocalExchangeChanged += ((exchange) =>
         {
            widgetControl.LocalExchange = exchange;
         });
         if (browser != null)
         {
            widgetControl.RegisterPromiseFunctionsWithRegistry(browser.jsPromiseRegistry);
         }
         return widgetControl;
      }

      /// <summary>
      /// Without a browser, a NullSymbolsObservable stands in, so the widget can still be built.
      /// </summary>
      private ActiveSymbolsObservable GetSymbolsObservable(BrowserWindow browser)
      {
         return browser != null ? browser.ActiveSymbolsObservable : new NullSymbolsObservable();
      }
   }
}
