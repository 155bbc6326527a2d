/*
 * Wraps an IDWidgetWPFControl and forwards most calls to it directly. Some results are reshaped on
 * the way out: identifier collections become arrays, and the widget's argument pairs become
 * "key=value" strings. SetArgs goes the other way and builds the widget's argument dictionary from
 * the public properties of any object passed in. The wrapper holds no state besides the widget
 * reference, so the calls can come in any order. The widget decides whether a call is valid at a
 * given moment.
 */
using SyneTia;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

namespace BelreVo.Platform.Browser.Toolbar
{
    public class IdWidgetDelegate
    {
        /// <summary>
        /// Every forwarding method works through this instance, set once by the constructor.
        /// </summary>
        private readonly IDWidgetWPFControl idWidget;

        public IdWidgetDelegate(IDWidgetWPFControl idWidget)
        {
            this.idWidget = idWidget;
        }

        public void ClearBox()
        {
            this.idWidget.ClearBox();
        }
        public void ClearWidget()
        {
            this.idWidget.ClearWidget();
        }
        public void Disable()
        {
            this.idWidget.Disable();
        }
        public void Enable()
        {
            this.idWidget.Enable();
        }
        public object GetAllIdents(bool bOnlyValidatedIdents)
        {
            // The collection is copied to an array and returned as object, so the caller gets a
            // plain array rather than a live collection.
            return this.idWidget.GetAllIdents().ToArray();
        }
        public object GetArgs()
        {
            // Each key/value pair becomes one "key=value" string, so pairs Exchange→X and Mode→Y
            // give ["Exchange=X", "Mode=Y"].
            return this.idWidget.GetArgs().Select(arg => arg.Key + "=" + arg.Value).ToArray();
        }
        public string GetCurrentIdent()
        {
            return this.idWidget.GetCurrentIdent();
        }
        public string GetCustomIdentKey()
        {
            return "";
        }
        public object GetIDLookupIdents()
        {
            // Like GetAllIdents, the lookup result is copied to an array.
            return this.idWidget.GetIDLookupIdents().ToArray();
        }
        public object GetPortfolioIdents(string filename, bool bFromLatestDate)
        {
            // The file name and the latest-date flag pass straight to the widget, and the result
            // is copied to an array.
            return this.idWidget.GetPortfolioIdents(filename, bFromLatestDate).ToArray();
        }

        public object GetWidth()
        {
            // The width is boxed as object for the caller.
            return this.idWidget.GetWidth();
        }

        public object GetWnd()
        {
            return new object();
        }
        public bool HasFocus()
        {
            return this.idWidget.HasFocus();
        }
        public void HideWidget()
        {
            this.idWidget.HideWidget();
        }
        public bool IsEnabled()
        {
            // IsEnabled is read as a property of the control rather than called as a widget
            // method.
            return this.idWidget.IsEnabled;
        }
        public bool IsHidden()
        {
            return this.idWidget.IsHidden();
        }
        public bool IsValid(string identifier)
        {
            return this.idWidget.IsValid(identifier);
        }
        public object RunCommand(object input)
        {
            // The input and the output pass through untouched, so their shape is set entirely by
            // the widget.
            return this.idWidget.RunCommand(input);
        }
        public void SetAddEdgarLookup(bool addEdgarLookup)
        {
            this.idWidget.SetAddEdgarLookup(addEdgarLookup);
        }
        public void SetAppModelILArgs(string ilArgs)
        {
            this.idWidget.SetAppModelILArgs(ilArgs);
        }
        public void SetAppModelILTypeFlag(string ilTypeFlag)
        {
            this.idWidget.SetAppModelILTypeFlag(ilTypeFlag);
        }
        public void SetArgs(object args)
        {
			// Only public instance properties declared on the runtime type itself are read, and
			// inherited ones are skipped. Each value is cast to string, so new { Exchange = "X" }
			// gives {Exchange: "X"}. A non-string property throws InvalidCastException, and a null
			// args throws at GetType.
			Dictionary<string, string> idwidgetArgs = args.GetType()
				.GetProperties(System.Reflection.BindingFlags.DeclaredOnly
				| System.Reflection.BindingFlags.Public
				| System.Reflection.BindingFlags.Instance).
				ToDictionary(propInfo => propInfo.Name,
							 propInfo => (string)propInfo.GetValue(args, null));

			// The dictionary built above replaces nothing locally; it is handed straight to the
			// widget.
			this.idWidget.SetArgs(idwidgetArgs);
        }
        public void SetControllerIDLookupFlag(string idLookupFlag)
        {
            this.idWidget.SetControllerIDLookupFlag(idLookupFlag);
        }
        public void SetCustomIdentKey(string customKey)
        {

        }
        public void SetDefaultWidgetText(string defaultText)
        {
            this.idWidget.SetDefaultWidgetText(defaultText);
        }
        public void SetFocus(bool bHighlightText)
        {
            // The flag chooses whether the current text is highlighted when focus is given.
            this.idWidget.SetFocus(bHighlightText);
        }
        public void SetIsComboIDLookup(bool isComboIDLookup)
        {
            this.idWidget.SetIsComboIDLookup(isComboIDLookup);
        }
        public void SetLocalExchange(string localExchange)
        {
            this.idWidget.SetLocalExchange(localExchange);
        }
        public void SetTooltip(string tooltip)
        {
            this.idWidget.SetTooltip(tooltip);
        }
        public void SetUseMarqueeLookup(bool useMarqueeLookup)
        {
            this.idWidget.SetUseMarqueeLookup(useMarqueeLookup);
        }
        public void SetWidth(double newWidth)
        {
            // The new width goes to the widget's own setter rather than to a WPF Width property.
            this.idWidget.SetWidth(newWidth);
        }
        public void ShowWidget()
        {
            this.idWidget.ShowWidget();
        }

        public object GetAllIdentsInOrder()
        {
            // The array keeps the order the widget returns, unlike the plain GetAllIdents call.
            return this.idWidget.GetAllIdentsInOrder().ToArray();
        }
        /// <summary>
        /// Gets the text in the IdBox (NOT the webst)
        /// </summary>
        /// <returns></returns>
        public string GetCurrentText()
        {
            return this.idWidget.GetCurrentText();
        }
        /// <summary>
        /// This function shows a marquee and returns an array of the ids on success
        /// </summary>
        /// <param name="callback"></param>
        /// <param name="args"></param>
        public void LaunchIdentifierLookup(Action<List<string>> callback, Dictionary<string, string> args)
        {
            // The callback and args go straight to the widget, which decides when the callback
            // runs and with which list.
            this.idWidget.LaunchIdentifierLookup(callback, args);
        }
    }
}
