using BelreVo.Interop.Browser;
using BelreVo.Interop.BelreVoApp;
using System;

namespace BelreVo.Platform.Browser.Toolbar
{
   /// <summary>
   /// One entry of a quick-action menu, holding its ID, a label, a visibility flag and two
   /// browser-window handlers supplied by the caller. Its attribute-marked private methods take a
   /// positional argument array. Each may reply through a script callback found at a fixed index,
   /// after any value arguments.
   /// </summary>
   public class QuickActionMenuEntry
   {
      public delegate void OnClickHandler(BrowserWindow browser);
      public delegate bool ShowButtonHandler(BrowserWindow browser);

      public readonly string ID = String.Empty;
      public string Label = String.Empty;
      public bool IsEntryVisible = true;

      /// <summary>
      /// Stored for callers; no method in this class invokes either handler.
      /// </summary>
      public readonly OnClickHandler onClickHandler;
      public readonly ShowButtonHandler showButtonHandler;

      public QuickActionMenuEntry(string id, string label, OnClickHandler clickHandler, ShowButtonHandler showHandler)
      {
         ID = id;
         Label = label;
         onClickHandler = clickHandler;
         showButtonHandler = showHandler;
      }

      /// <summary>
      /// Sets the result synchronously and also passes the current visibility to the callback at
      /// index 0, if one is given.
      /// </summary>
      [FunctionSupportAttribute]
      private void IsVisible(Array arguments, ref object result)
      {
         result = IsEntryVisible;
         ExecuteAsyncCallback(arguments, 0, new object[] { IsEntryVisible });
      }

      [FunctionSupportAttribute]
      private void SetVisible(Array arguments, ref object result)
      {
         // Expects a bool at index 0. A missing or non-bool argument returns early, without
         // changing state or calling the callback.
         bool? value = arguments.Length > 0 ? arguments.GetValue(0) as bool? : null;
         if (!value.HasValue)
         {
            return;
         }  
         IsEntryVisible = (bool)value;
         // The callback at index 1 is invoked with no arguments. The empty params array is not
         // null, so the call still goes out.
         ExecuteAsyncCallback(arguments, 1);
      }

      [FunctionSupportAttribute]
      private void GetLabel(Array arguments, ref object result)
      {
         result = Label;
         ExecuteAsyncCallback(arguments, 0, new object[] { Label });
      }

      [FunctionSupportAttribute]
      private void SetLabel(Array arguments, ref object result)
      {
         // A missing, non-string or empty label is ignored, and the callback at index 1 is then
         // not called.
         string label = arguments.Length > 0 ? arguments.GetValue(0) as string : null;
         if (String.IsNullOrEmpty(label))
         {
            return;
         }
         Label = label;
         ExecuteAsyncCallback(arguments, 1);
      }

      /// <summary>
      /// Does nothing if the arguments array is too short to hold the callback index, or if the
      /// element there is not a script function. For example, IsVisible called with an empty array
      /// only sets the result.
      /// </summary>
      private void ExecuteAsyncCallback(Array arguments, int indexOfCallback, params object[] result)
      {
         if (arguments.Length <= indexOfCallback)
         {
            return;
         }
         IJavaScriptFunction callback = arguments.GetValue(indexOfCallback) as IJavaScriptFunction;
         if (callback != null && result != null)
         {
            callback.AsyncExecute(result);
         }
      }
   }
}
