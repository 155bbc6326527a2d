/*
 * Metadata contract exposing the parameter type that a binder is associated with.
 */
using BelreVo.Platform.Application.ICS.Application.Parameters;
using System;

namespace BelreVo.Platform.Application.ICS.Coi.Referencing
{
  public interface IParameterBinderMetadata
  {
    Type ParameterType { get; }
  }
}
