/*
 * Carries a start-date warning text and its details, both required to be non-blank; unlike its
 * siblings here it does not derive from MessageBase.
 */
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Application.Messages
{
    public sealed class StartDateChangedWarningMessage
    {
        private readonly string _warning;
        private readonly string _details;

        public string Warning { get { return _warning; } }
        public string Details { get { return _details; } }

        public StartDateChangedWarningMessage(string warning, string details)
        {
            Contract.Requires(!string.IsNullOrWhiteSpace(warning));
            Contract.Requires(!string.IsNullOrWhiteSpace(details));
            _warning = warning;
            _details = details;
        }
    }
}
