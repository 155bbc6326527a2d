/*
 * Service located by name plus an optional path; its Type is "lima".
 */
namespace BelreVo.OiRemote.Features.Services
{
    public class LimaServiceType : ServiceType
    {
        public string ServiceName { get; set; }
        public string ServicePath { get; set; }

        public override string Type => "lima";
    }
}
