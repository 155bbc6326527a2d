/*
 * Request with no arguments that invokes the FetchSettings function.
 */
namespace BelreVo.Platform.Application.ICS.Service
{
    public class FetchSettingsRequest : IcsServiceRequest
	{
        private const string FunctionName = "FetchSettings";

        public override string Function => FunctionName;
    }
}
