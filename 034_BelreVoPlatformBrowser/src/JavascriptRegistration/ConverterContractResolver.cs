/*
 * Contract resolver that camel-cases property names and attaches a fixed converter to four types:
 * WPF Color, TimeZoneInfo, DateTime and ComponentApplicationState. It gives every enum type a
 * converter that writes enum names as strings. JavaScriptObjectBuilder and
 * ComponentApplicationStateConverter build serializers with it, so values bound for the browser
 * take these forms.
 */
using System;
using System.Collections.Generic;
using System.Windows.Media;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Linq;
using BelreVo.Platform.ApplicationInterface;
using Newtonsoft.Json.Serialization;

namespace BelreVo.Platform.Browser.JavascriptRegistration
{
   public class ConverterContractResolver : CamelCasePropertyNamesContractResolver
	{
		public ConverterContractResolver()
		{
			// With ISerializable ignored, types that implement it are serialized from their
			// properties rather than through that interface.
			IgnoreSerializableInterface = true;
		}

		public static readonly ConverterContractResolver Instance = new ConverterContractResolver();
		private static readonly Dictionary<Type, JsonConverter> typeConverters =
			new Dictionary<Type, JsonConverter>
				{
			      { typeof(Color), new ColorJsonConverter() },
			      { typeof(TimeZoneInfo), new TimeZoneInfoConverter() },
						{ typeof(DateTime), new IsoDateTimeConverter() },
						{ typeof (ComponentApplicationState), new ComponentApplicationStateConverter() }
				};

		protected override JsonContract CreateContract(System.Type objectType)
		{
			JsonContract contract = base.CreateContract(objectType);

			// A mapped converter takes precedence over the enum rule; types that are neither
			// mapped nor enums keep the base contract.
			if (typeConverters.ContainsKey(objectType))
			{
				contract.Converter = typeConverters[objectType];
			}
			else if (objectType.IsEnum)
			{
				contract.Converter = new StringEnumConverter();
			}
			return contract;
		}
	}
}
