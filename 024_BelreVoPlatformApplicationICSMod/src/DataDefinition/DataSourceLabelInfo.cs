using Newtonsoft.Json;
using System;

namespace BelreVo.Platform.Application.ICS.Model.DataDefinition
{
  // Do not reorder JSON attributes in the comparison operator

  [JsonObject(MemberSerialization.OptIn)]
  public sealed class DataSourceLabelInfo : IEquatable<DataSourceLabelInfo>
  {
    /// <summary>
    /// Label may be null when set through the constructor, and GetHashCode then uses zero as the
    /// label hash.
    /// </summary>
    [JsonPropertyAttribute("Label")]
    public string Label { get; private set; }

    [JsonPropertyAttribute("IsFqlFetchable")]
    public bool IsFqlFetchable { get; private set; }

    [JsonConstructor]
    public DataSourceLabelInfo(string label, bool isFqlFetchable = false)
    {
      Label = label;
      IsFqlFetchable = isFqlFetchable;
    }

    public override bool Equals(object obj)
    {
      // The "as" cast gives null for any other type, so Equals(DataSourceLabelInfo) returns false
      // for it.
      return Equals(obj as DataSourceLabelInfo);
    }

    public bool Equals(DataSourceLabelInfo other)
    {
      if (other == null)
      {
        return false;
      }

      // N.B. Checking hash codes here is not reliable!

      return
        Label == other.Label &&
        IsFqlFetchable == other.IsFqlFetchable;
    }

    public override int GetHashCode()
    {
      // Label and flag are combined as Label hash times 17, then XOR with the flag hash.
      return (Label == null ? 0 : Label.GetHashCode()) * 17 ^ IsFqlFetchable.GetHashCode();
    }

    public static bool operator ==(DataSourceLabelInfo lhs, DataSourceLabelInfo rhs)
    {
      // object.Equals treats two nulls as equal and one null as unequal, so the typed Equals is
      // only reached when both sides are non-null.
      return object.Equals(lhs, rhs);
    }

    public static bool operator !=(DataSourceLabelInfo lhs, DataSourceLabelInfo rhs)
    {
      return !object.Equals(lhs, rhs);
    }

    /// <summary>
    /// Shared sentinel with an empty label and the flag cleared, compared by value like any other
    /// instance.
    /// </summary>
    private static readonly DataSourceLabelInfo EmptyDataSourceLabelInfo = new DataSourceLabelInfo(
        label: string.Empty,
        isFqlFetchable: false);

    public static DataSourceLabelInfo Empty
    {
      get { return EmptyDataSourceLabelInfo; }
    }
  }
}
