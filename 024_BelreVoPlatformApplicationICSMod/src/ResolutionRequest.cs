/*
 * Pairs one ticker with the metadata fields to resolve for it; the field collection is stored as
 * given, not copied, and requests compare by reference.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model
{
    internal sealed class ResolutionRequest
    {
        public string Ticker { get; private set; }
        public IEnumerable<IdResolutionDao.MetadataField> MetadataFields { get; private set; }

        public ResolutionRequest(string ticker, IEnumerable<IdResolutionDao.MetadataField> resolutionItems)
        {
            Contract.Requires(ticker!=null);
            Contract.Requires(resolutionItems!=null);
            Ticker = ticker;
            MetadataFields = resolutionItems;
        }
    }
}
