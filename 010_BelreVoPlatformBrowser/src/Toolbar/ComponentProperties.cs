/*
 * Defines the settings a toolbar component can take from its definition, one virtual setter per
 * definition parameter. By default every setter throws NotSupportedException, so a subclass
 * overrides only the settings its component accepts. ToolbarComponentFactory calls these setters
 * through IToolbarComponent.Properties. When it catches the exception, it logs it and leaves the
 * component out of the toolbar. So a definition that gives an unsupported parameter, such as Width
 * for a user button, drops that component.
 */
using BelreVo.Utilities.Atlas;
using SyneTia;
using System;

namespace BelreVo.Platform.Browser.Toolbar
{
   //represents a toolbar component's modifiable behavior
   public abstract class ComponentProperties
   {
      public virtual void SetName(string name)
      {
         throw new NotSupportedException();
      }

      public virtual void SetWidth(double width)
      {
         throw new NotSupportedException();
      }

      public virtual void SetHorizontalAlignment(string horizontalAlignment)
      {
         throw new NotSupportedException();
      }

      public virtual void SetWidgetArgs(string[] widgetArgs)
      {
         throw new NotSupportedException();
      }

      public virtual void SetQuickActionItems(string quickActionItems)
      {
         throw new NotSupportedException();
      }

      public virtual void SetSourceFormat(string sourceFormat)
      {
         throw new NotSupportedException();
      }

      public virtual void SetSource(string source)
      {
         throw new NotSupportedException();
      }

      public virtual void SetHoverSource(string hoverSource)
      {
         throw new NotSupportedException();
      }

      public virtual void SetPressedSource(string pressedSource)
      {
         throw new NotSupportedException();
      }

      public virtual void SetDisabledSource(string disabledSource)
      {
         throw new NotSupportedException();
      }

      public virtual void SetToolTipInfo(string toolTipInfo)
      {
         throw new NotSupportedException();
      }
   }
}
