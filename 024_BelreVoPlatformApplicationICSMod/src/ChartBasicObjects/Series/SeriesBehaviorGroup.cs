/*
 * Groups series behaviors under an id and a description. The constructor copies the series into a
 * list and merges every member's technical parameters into one definition. Equality checks the id,
 * the description and the series in their order.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series
{
  public class SeriesBehaviorGroup : IEquatable<SeriesBehaviorGroup> 
  {
    public string Id { get; private set; }

    public string Description { get; private set; }

    public IEnumerable<SeriesBehavior> Series { get; private set; }
    public TechnicalParametersDefinition TechnicalParameters { get; private set; }
    public SeriesBehaviorGroup(string id, string description, IEnumerable<SeriesBehavior> series)
    {
      if (id == null)
      {
        throw new ArgumentNullException("id");
      }
      if (description == null)
      {
        throw new ArgumentNullException("description");
      }
      if (series == null)
      {
        throw new ArgumentNullException("series");
      }
      Id = id;
      Description = description;
      // Copying into a new list means later changes to the caller's sequence do not change Series.
      Series = new List<SeriesBehavior>(series);
      List<string> technicalParameter = new List<string>();
      foreach (var behavior in Series)
      {
        // Parameters are appended in series order, and the list keeps duplicates before it reaches
        // TechnicalParametersDefinition.
        technicalParameter.AddRange(behavior.TechnicalParameter.TechnicalParameters);
      }
      TechnicalParameters = new TechnicalParametersDefinition(technicalParameter);
    }

    public override bool Equals(object right)
    {
      if (right == null)
      {
        return false;
      }
      if (object.ReferenceEquals(this, right))
      {
        return true;
      }
      if (this.GetType() != right.GetType())
      {
        return false;
      }
      // The exact type check above means this cast cannot fail.
      return this.Equals((SeriesBehaviorGroup)right);
    }

    public override int GetHashCode()
    {
      // Equal groups share an Id, so hashing on the Id alone stays consistent with Equals.
      return Id.GetHashCode();
    }

    public bool Equals(SeriesBehaviorGroup other)
    {
      if (other == null)
      {
        return false;
      }
      // SequenceEqual compares by position, so the same series in a different order make the
      // groups unequal.
      return Id.Equals(other.Id)
        && Description.Equals(other.Description)
        && Series.SequenceEqual(other.Series);
    }
  }
}
