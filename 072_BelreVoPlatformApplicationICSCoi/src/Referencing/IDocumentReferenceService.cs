/*
 * Declares a service that exposes a document's reference collection, signals changes through
 * ReferencesChanged, and can open an editor for those references.
 */
using BelreVo.Interop.apw.ReferenceManager;
using BelreVo.Platform.Application.ICS.Application.Parameters;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using System;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Coi.Referencing
{
  public interface IDocumentReferenceService
  {
    event EventHandler ReferencesChanged;

    DocumentReferenceCollection References { get; }
    void LaunchEditor();
  }
}
