using System;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;

namespace BelreVo.Platform.Browser.Toolbar
{
   /// <summary>
   /// Static helpers that turn configuration strings into WPF property values and report failures
   /// as ToolbarComponentException.
   /// </summary>
   public class ToolbarComponentUtils
   {
      //set property (name) on given object (object o) to given value (value)
      public static void SetPropertyValue(object o, string property, object value)
      {
         // Looks the property up by name on the runtime type and does nothing if none exists. Enum
         // properties are parsed from the value's string form, and other types are converted with
         // Convert.ChangeType.
         try
         {
            PropertyInfo pInfo = o.GetType().GetProperty(property);
            if (pInfo != null)
            {
               if (pInfo.PropertyType.IsEnum)
               {
                  pInfo.SetValue(o, Enum.Parse(pInfo.PropertyType, value.ToString()), null);
               }
               else
               {
                  pInfo.SetValue(o, Convert.ChangeType(value, pInfo.PropertyType), null);
               }
            }
         }
         catch (Exception e)
         {
            throw new ToolbarComponentException("Error in setting property '" + property + "' with value '" + value.ToString() + "'", e);
         }
      }

      public static void SetButtonHorizontalAlignment(FrameworkElement element, string alignment)
      {
         // The same string is parsed as both a Dock and a HorizontalAlignment, case-sensitively,
         // so only "Left" and "Right" succeed for both. "Center" fails at the Dock parse before
         // anything changes. "Top" sets the dock first and then fails at the alignment, leaving
         // the dock applied.
         try
         {
            Dock dock = (Dock)Enum.Parse(typeof(Dock), alignment);
            DockPanel.SetDock(element, dock);
            HorizontalAlignment h = (HorizontalAlignment)Enum.Parse(typeof(HorizontalAlignment), alignment);
            element.HorizontalAlignment = h;
         }
         catch (Exception e)
         {
            throw new ToolbarComponentException("Unable to set button horizontal alignment", e);
         }
      }
   }
}
