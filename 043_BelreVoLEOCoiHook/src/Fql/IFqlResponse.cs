/*
 * An FQL response's error flag, result and hyperlink, compared either exactly or with a supplied
 * double comparer.
 */
using System;
using System.Collections.Generic;

namespace BelreVo.LEO.CoiHook.Fql
{
  public interface IFqlResponse : IEquatable<IFqlResponse>
  {
    bool IsError { get; }
    object Result { get; }
    object Hyperlink { get; }
    bool Equals(IFqlResponse other, IEqualityComparer<double> rounder);
  }
}
