using System;
using System.IO;
using BelreVo.Utilities.Atlas;
using Newtonsoft.Json;

namespace BelraFen
{
	[JsonObject(MemberSerialization.OptIn)]
	public class FcrInfo
	{
		[JsonProperty("username")] public readonly string UserName;
		[JsonProperty("serial_number")] public readonly string Serial;

		// Json deserialize requires this exist, but in practice it will not be called since it is created from the file directly.
		private FcrInfo()
		{
		}

		public static FcrInfo FromFcrFile()
		{
			string signonFile;
			try
			{
				var fi = new FileInfo(Path.Combine(FileLocations.BelreVoDir, "SIGNON.FCR"));
				if (!fi.Exists)
				{
					// Thrown only to reach the shared catch: a missing file, unreadable file or
					// bad JSON all log and give null.
					throw new Exception("FCR file not found at " + fi.FullName);
				}

				// The true argument lets a byte order mark choose the encoding.
				using (var file = new StreamReader(fi.FullName, true))
				{
					signonFile = file.ReadToEnd();
				}

				return JsonConvert.DeserializeObject<FcrInfo>(signonFile);
			}
			catch (Exception ex)
			{
				Log.Error("Couldn't create FcrCreds", ex);
			}

			return null;
		}
	}
}
