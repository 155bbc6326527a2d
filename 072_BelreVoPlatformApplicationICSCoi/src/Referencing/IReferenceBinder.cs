/*
 * Declares a binder that links application parameters to named references. It is initialized with
 * an engine, looks up the binding for each parameter, raises BindingChanged, and round-trips its
 * state as a string through Save and Load.
 */
using BelreVo.Platform.Application.ICS.Application.Parameters;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using System;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Coi.Referencing
{
  public interface IReferenceBinder
  {
    bool IsInitialized { get; }

    void Initialize(EngineProxy engine);

    ReferenceBinding GetBinding(ApplicationParameter parameter);
    event EventHandler<ReferenceBindingEventArgs> BindingChanged;

    void Bind(ApplicationParameter param, string refName);
    void Unbind(ApplicationParameter param);

    void Load(string state);
    string Save();
  }
}
