/*
 * Pairs template metadata, keyed by string, with a last-modification time. Both references go into
 * readonly fields and the properties return them as they are, so callers share the dictionary and
 * can still change its entries.
 */
using System;
using System.Collections.Generic;

namespace BelreVo.TemplateLibrary
{
    /*
     * TemplateList = main storage class that we serialize in our repo.json
     */
    class TemplateList
    {

        private readonly Dictionary<string, TemplateMetadata> _templates;
        private readonly DateTime _lastModification;

        public Dictionary<string, TemplateMetadata> Templates { get { return _templates;  } }
        public DateTime LastModification { get { return _lastModification; } }

        public TemplateList(Dictionary<string, TemplateMetadata> templates, DateTime lastModification)
        {
            _templates = templates;
            _lastModification = lastModification;
        }
    }
}
