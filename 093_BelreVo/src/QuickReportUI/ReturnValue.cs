/*
 * Wraps a result for JSON return to a caller. The wrapper holds one Result with an hr code, an
 * stderr text and a Value carrying a dialog id, report options and widget controller settings.
 * Because serialization is opt-in, only the private result list is written.
 * DefaultValueHandling.Ignore drops members that hold their default values, such as an hr of 0 or
 * a null reportopt.
 */
using BelreVo.QRLib.UI;
using Newtonsoft.Json;
using System.Collections.Generic;

namespace QuickReportUI
{
	[JsonObject(MemberSerialization.OptIn)]
	internal class ReturnValue
	{
		// Fields
		public static int E_FAIL = -2147467259;
		/// <summary>
		/// This is left at its default of 0.
		/// </summary>
		public static int S_OK;

		// Properties
		public int hr
		{
			set
			{
				// hr and stderr are write-only shortcuts into the single result entry that the
				// constructor creates.
				this.result[0].hr = value;
			}
		}

		public string stderr
		{
			set
			{
				this.result[0].stderr = value;
			}
		}

		public Result.Value value
		{
			get
			{
				return this.result[0].value;
			}
		}

		[JsonProperty]
		private List<Result> result { get; set; }

		// Methods
		public ReturnValue()
		{
			this.result = new List<Result>(1);
			this.result.Add(new Result());
		}

		public string ToJson()
		{
			return JsonConvert.SerializeObject(this, mainHelpers.GetJsonFormatting(), new JsonSerializerSettings
			{
				DefaultValueHandling = DefaultValueHandling.Ignore
			});
		}

		// Nested Types
		public class Result
		{
			public int hr { get; set; }

			public string stderr { get; set; }

			public Value value { get; set; }

			public Result()
			{
				this.hr = 0;
				this.stderr = "";
				// The hr value of 0 and the empty stderr are set explicitly. The hr value of 0 is
				// dropped when serialized with the Ignore setting.
				this.value = new Value();
			}

			public class Value
			{
				public WidgetControllerSettings widgetctrlr { get; set; }

				public string dialogid { get; set; }
				public BelreVo.QRLib.Report.ReportOpt reportopt { get; set; }

				public Value()
				{
					this.dialogid = "";
					// Both the report options and the widget settings start as null, and the
					// caller fills them in before calling ToJson.
					this.reportopt = null;
					this.InitMembers();
				}

				private void InitMembers()
				{
					this.widgetctrlr = null;
				}
			}
		}
	}
}
