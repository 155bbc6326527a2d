/*
 * Delegate that applies a string value to an application parameter.
 */
using BelreVo.Platform.Application.ICS.Application.Parameters;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Coi.Referencing
{
  public delegate void ParameterBinder(ApplicationParameter parameter, string value);
}
