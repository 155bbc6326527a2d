/*
 * Carries a template warning and its details; both must be non-null, but unlike
 * StartDateChangedWarningMessage empty or blank text is allowed.
 */
using System.Diagnostics.Contracts;
using GalaSoft.MvvmLight.Messaging;

namespace BelreVo.Platform.Application.ICS.Application.Messages
{
    public class TemplateWarningMessage : MessageBase
    {
        private readonly string _warning;
        private readonly string _details;

        public string Warning { get { return _warning; } }
        public string Details { get { return _details; } }

        public TemplateWarningMessage(string warning, string details)
        {
            Contract.Requires(warning != null);
            Contract.Requires(details != null);
            _warning = warning;
            _details = details;
        }
    }
}
