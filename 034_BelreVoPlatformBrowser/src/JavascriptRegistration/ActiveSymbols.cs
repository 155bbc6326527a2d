/*
 * Carries a ticker list, a locale and an optional SymbolSource, and renders them either as compact
 * JSON text or as a browser script object. Both renderings write the same three keys from Keys.
 * Both leave every key out when all three values are null, which gives an empty object. Only the
 * JSON rendering escapes tickers; the script object gets them as a plain string array.
 */
using System.Collections.Generic;
using System.Linq;
using BelreVo.Interop.Browser;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.Platform.Browser.JavascriptRegistration
{
   public class ActiveSymbols
   {
      public List<string> Tickers { get; private set; }
      public string Locale { get; private set; }
      public SymbolSource? Source { get; private set; }

	  /// <summary>
	  /// Leaves all three values null, so IsEmpty is true and both renderings give an empty object.
	  /// </summary>
	  public ActiveSymbols()
      {
	     Tickers = null;
	     Locale = null;
	     Source = null;
      }

      public ActiveSymbols(List<string> tickers, string locale, SymbolSource? source)
      {
         Tickers = tickers;
         Locale = locale;
	     Source = source;
	  }

	  public static class Keys
	  {
		 public static readonly string Ticker = "ticker";
		 public static readonly string Source = "source";
		 public static readonly string Locale = "locale";
	  }

	  private string GetSourceString()
	  {
		 // Gives null when no source is set, otherwise the enum member's name.
		 return Source == null ? (string)null : Source.ToString();
	  }

	  public virtual string ToJson()
	  {
         var json = new JObject();
         // If any one of the three values is set, all three keys are written, and unset ones get
         // null values.
         if (!IsEmpty())
         {
            // Tickers are escaped only on this JSON path and passed raw in ToJavaScriptObject.
            json[Keys.Ticker] = GetHtmlEncodedTickers(Tickers);
            json[Keys.Locale] = Locale;
            json[Keys.Source] = GetSourceString();
         }
         return json.ToString(Formatting.None, null);
      }

	   public virtual IJavaScriptObject ToJavaScriptObject()
	   {
		   JavaScriptObject obj = new JavaScriptObjectClass();
		   if (!IsEmpty())
		   {
			   obj.SetValue(Keys.Ticker, GetTickers(Tickers));
			   obj.SetValue(Keys.Locale, Locale);
			   obj.SetValue(Keys.Source, GetSourceString());
		   }
		   return obj;
	   }

	   private static string[] GetTickers(List<string> tickers)
	   {
		   // A null list stays null here instead of becoming an empty array.
		   return tickers == null ? null : tickers.ToArray();
	   }

	   private static JArray GetHtmlEncodedTickers(List<string> tickers)
      {
          var array = new JArray();
          // A null list gives an empty JSON array, unlike GetTickers, which gives null.
          if (tickers!= null)
          {
              foreach (var tick in tickers)
              {
                  array.Add(HtmlEncode(tick));
              }
          }
          return array;
      }
      private static string HtmlEncode(string ticker)
      {
         // Example: a'b becomes a&#39;b, and a null ticker stays null in the array.
         return ticker == null ? null : ticker
            .Replace("\\", "&#92;")
            .Replace("'", "&#39;")
            .Replace("\"", "&#34;");
      }
      /// <summary>
      /// Empty strings and an empty list count as set, so CreateDefault's empty list and empty
      /// locale make the object non-empty.
      /// </summary>
      private bool IsEmpty()
      {
         return (Source == null && Tickers == null && Locale == null);
      }
   }
}
