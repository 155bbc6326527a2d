/*
 * Base for feature service descriptions; each subclass returns a fixed Type string.
 */
namespace BelreVo.OiRemote.Features.Services
{
    public abstract class ServiceType
    {
        public abstract string Type { get; }
    }
}
