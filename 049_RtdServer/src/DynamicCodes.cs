/*
 * Reads code definitions from XML and yields each one as a name paired with a field map element.
 * The parameterless entry fetches the XML text from the office service, starts an asynchronous
 * execution of the same resource, and hands the text to the parsing overload. That overload keeps
 * only CodeMap groups whose version is not newer than the running assembly. It turns each child
 * node into a pair and drops nodes that fail validation.
 */
using BelreVo.Interop.AtlasResourceHelper;
using BelreVo.Utilities.Atlas;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

namespace RtdServer
{
	public static class DynamicCodes
	{
		public static IEnumerable<Tuple<string, Constants.FieldMapElement>> GetCodesFromXml()
		{
			var officeWrapper = new OfficeServiceClass();
			// Get and AsyncExecute run as soon as this method is called, because this method is
			// not an iterator; only the parsing is deferred.
			string onlineXml = officeWrapper.Get("txtfile:clive_online_codes_v2", false);
			officeWrapper.AsyncExecute("txtfile:clive_online_codes_v2", true);
			return GetCodesFromXml(onlineXml);
		}

		/// <summary>
		/// As an iterator, this runs nothing until the result is enumerated, so malformed XML
		/// throws from the caller's loop and not from this call.
		/// </summary>
		public static IEnumerable<Tuple<string, Constants.FieldMapElement>> GetCodesFromXml(string xml)
		{
			var doc = new XmlDocument();
			doc.LoadXml(xml);
			var codeMaps = doc.SelectNodes("Codes/CodeMap");

			if (codeMaps == null) yield break;
			var codeVersion = typeof (Rtd).Assembly.GetName().Version;
			Log.Debug("Code version used in dynamic clive codes is "+codeVersion);
			foreach (var codeMap in codeMaps.Cast<XmlNode>().Where(codeMap => codeMap != null && codeMap.Attributes != null && codeMap.Attributes["version"] != null))
			{
				Version newCoVersion;
				if (Version.TryParse(codeMap.Attributes["version"].Value, out newCoVersion) == false)
				{
					Log.Error("Invalid node version found in dynamic clive codes XML: " + codeMap.Attributes["version"].Value);
					continue;
				}
				if (codeVersion >= newCoVersion)
				{
					Log.Debug("Processing CodeMap version " + newCoVersion);
					foreach (var code in from XmlNode child in codeMap.ChildNodes select ParseXmlNodeAndGetData(child) into code where code != null select code)
						yield return code;
				}
				else
					Log.Debug($"Ignoring CodeMap version {newCoVersion} because it is newer than running Atlas version");
			}
			yield break;
		}
		/// <summary>
		/// Requires name, type and extraArgs, plus at least one of datafeed_id and fql; backupFql
		/// is optional. A missing value or a thrown exception returns null, which the caller
		/// filters out.
		/// </summary>
		private static Tuple<string, Constants.FieldMapElement> ParseXmlNodeAndGetData(XmlNode xNode)
		{
			string outerXml = null;
			try
			{
				if (xNode.Attributes == null) return null;

				var name = TryGetValueFromAttribute(xNode, "name");				
				if (name == null)
				{
					Log.Error("Name attribute missing in " + xNode.OuterXml);
					return null;
				}

				var dataFeedId = TryGetValueFromAttribute(xNode, "datafeed_id");
				var fql = TryGetValueFromAttribute(xNode, "fql");

				if (dataFeedId == null && fql == null)
				{
					Log.Error("Both datafeed id and fql are missing for " + xNode.OuterXml);
					return null;
				}

				var fieldDataType = TryGetValueFromAttribute(xNode, "type");				
				if (fieldDataType == null)
				{
					Log.Error("FieldDataType is missing for " + xNode.OuterXml);
					return null;
				}

				var extraArgs = TryGetValueFromAttribute(xNode, "extraArgs");				
				if (extraArgs == null)
				{
					Log.Error("ExtraArgs field is missing for " + xNode.OuterXml);
					return null;
				}

				var backupFql = TryGetValueFromAttribute(xNode, "backupFql");

				// This is the only place outerXml is set, so the catch log includes the node XML
				// only for failures from this point on.
				outerXml = xNode.OuterXml;

				var fieldValues = Constants.CreateFieldMapElement(extraArgs, fieldDataType, dataFeedId, fql, backupFql);
				
				return new Tuple<string, Constants.FieldMapElement>(name, fieldValues);
			}
			catch (Exception e)
			{
				Log.Error(" Exception caught while parsing online XML document used for dynamic Clive codes"+outerXml, e);				
				return null;
			}
		}

		private static string TryGetValueFromAttribute(XmlNode xNode, string attribute)
		{
			try
			{
				return xNode?.Attributes?[attribute]?.Value;
			}
			catch (Exception)
			{
				return null;
			}
		}
	}
}
