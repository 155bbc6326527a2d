/*
 * Builds JavaScript-style names from a property name. The first character is lower-cased for the
 * property name, so "PageSize" gives "pageSize", or upper-cased and wrapped as "on…Changed" for
 * the event name. An empty string throws.
 */
namespace BelreVo.Platform.Browser.Settings
{
	public static class JavaScriptPropertyNameFormatter
	{
		public static string GetFormattedPropertyName (string propertyName)
		{
			var formattedName = propertyName [0].ToString ().ToLower ();
			if (propertyName.Length > 1)
			{
				formattedName += propertyName.Substring (1);
			}

			return formattedName;
		}

		public static string GetFormattedPropertyEventName (string propertyName)
		{
			var formattedName = propertyName [0].ToString ().ToUpper ();
			if (propertyName.Length > 1)
			{
				formattedName += propertyName.Substring (1);
			}

			return "on" + formattedName + "Changed";
		}
	}
}
