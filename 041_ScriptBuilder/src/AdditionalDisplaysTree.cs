/*
 * A tree of labelled display nodes that can be deep-copied. Expansion state is not stored on a
 * node but in a static dictionary keyed by Label, so every node and every clone with the same
 * label shares one expanded/collapsed flag. Clone copies the strings and rebuilds the child list
 * recursively.
 */
using System;
using System.Collections.Generic;

namespace ScriptBuilder
{
  public class AdditionalDisplaysTree : ICloneable
  {
    /// <summary>
    /// Shared by all instances for the life of the process; a label never set reads as collapsed
    /// (false).
    /// </summary>
    private static Dictionary<string, bool> _collapsedStates = new Dictionary<string, bool>();

    /// <summary>
    /// Human-readable name that the user sees
    /// </summary>
    public string Label { get; set; }

    /// <summary>
    /// BelreVoQL display SID
    /// </summary>
    public string Id { get; set; }

    /// <summary>
    /// BelreVoQL nodes that are children of this node
    /// </summary>
    public List<AdditionalDisplaysTree> Children { get; set; }

    public bool IsExpanded
    {
      get
      {
        bool expanded;
        if (_collapsedStates.TryGetValue(Label, out expanded))
        {
          return expanded;
        }

        return false;
      }
      set { _collapsedStates[Label] = value; }
    }

    public object Clone()
    {
      AdditionalDisplaysTree copy = this.MemberwiseClone() as AdditionalDisplaysTree;
      copy.Label = (string)Label.Clone();
      copy.Id = Id != null ? (string)Id.Clone() : null;
      // MemberwiseClone left the copy pointing at the original's list, so a new list is built to
      // keep the two trees independent.
      if(copy.Children != null)
      {
        copy.Children = new List<AdditionalDisplaysTree>();
        foreach(var child in Children)
        {
          copy.Children.Add((AdditionalDisplaysTree)child.Clone());
        }
      }
      return copy;
    }
  }
}
