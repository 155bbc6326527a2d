/*
 * Request with no arguments that invokes ReadGlobalCalendarDict.
 */
namespace BelreVo.Platform.Application.ICS.Service
{
	public class ReadGlobalCalendarDictRequest : IcsServiceRequest
	{
		public override string Function => "ReadGlobalCalendarDict";
	}
}
