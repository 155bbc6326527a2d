/*
 * Helpers for reading JSON into typed values. The Mandatory overloads turn absent fields into
 * MissingJsonFieldException, Optional and ConvertJsonArray supply defaults and typed arrays, and
 * ParseFinsterJson deserializes a whole document into a PresentationModification with enums
 * accepted as names.
 */
using System;
using System.Collections.Generic;

using BelreVo.Utilities.Office.Finster.Exceptions;
using BelreVo.Utilities.Office.Finster.JsonTypes;

using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Linq;

namespace BelreVo.Utilities.Office.Finster.Utilities
{
	internal static class JsonUtilities
	{
		/// <summary>
		/// Struct overload: a Nullable without a value means the field was absent; fieldName only
		/// labels the exception.
		/// </summary>
		public static T Mandatory<T>( T? value, string fieldName ) where T : struct
		{
			if (!value.HasValue)
				throw new MissingJsonFieldException( fieldName );
			return value.Value;
		}

		public static T Mandatory<T>( T value, string fieldName ) where T: class
		{
			if (null == value)
				throw new MissingJsonFieldException( fieldName );
			return value;
		}

		public static T Optional<T>( this T? value, T defaultValue ) where T : struct => value.HasValue ? value.Value : defaultValue;
		public static T[] ConvertJsonArray<T>( JArray array )
		{
			var list = new List<T>();
			foreach (var v in array)
				list.Add( v.Value<T>() );
			return list.ToArray();
		}

		/// <summary>
		/// Shared by every ParseFinsterJson call so enum members are read from their string names.
		/// </summary>
		private static readonly JsonConverter[] _converters = new JsonConverter[] { new StringEnumConverter() };

	    /// <summary>
	    ///   Parses a Finster JSON string onto a PresentationModification object
	    /// </summary>
	    /// <param name="json"> The JSON string to parse</param>
	    /// <returns>
	    ///   A <see cref="PresentationModification" />, which is a .NET object containing Finster's JSON members
	    /// </returns>
	    public static PresentationModification ParseFinsterJson(string json)
	    {
	        var parsedObject = JsonConvert.DeserializeObject<PresentationModification>(json, _converters);

	        // DeserializeObject can return null without raising an error, for example on the JSON
	        // literal null, so that case becomes an ArgumentException here.
	        if (parsedObject == null)
	        {
	            throw new ArgumentException(@"Error converting JSON into object (no error raised)");
	        }

	        return parsedObject;
	    }
	}
}
