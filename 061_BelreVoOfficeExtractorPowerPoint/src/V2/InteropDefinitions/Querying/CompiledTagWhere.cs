/*
 * Turns a deserialized TagWhere filter tree into a matcher over cached tags. From walks the tree
 * once. It wraps the name and value string predicates in CompiledStringPredicate and compiles the
 * $or, $and and $not children recursively. Matches and MatchesIndex then evaluate the compiled
 * tree without touching the source objects. A null predicate or child imposes no constraint.
 */
using System;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;

public sealed class CompiledTagWhere {
    private readonly CompiledStringPredicate _name;
    private readonly CompiledStringPredicate _value;
    /// <summary>
    /// Null when no $or was given; an empty array is kept and makes both match methods return
    /// false.
    /// </summary>
    private readonly CompiledTagWhere[] _or;
    private readonly CompiledTagWhere[] _and;
    private readonly CompiledTagWhere _not;

    private CompiledTagWhere(
        CompiledStringPredicate name,
        CompiledStringPredicate value,
        CompiledTagWhere[] or,
        CompiledTagWhere[] and,
        CompiledTagWhere not)
    {
        this._name = name;
        this._value = value;
        this._or = or;
        this._and = and;
        this._not = not;
    }

    public static CompiledTagWhere From(TagWhere where) {
        // An absent filter compiles to null, which also lets null entries in $or or $and arrays
        // pass through ConvertAll as null.
        if (where == null) return null;
        return new CompiledTagWhere(
            where.Name is { } n ? new CompiledStringPredicate(n) : null,
            where.Value is { } v ? new CompiledStringPredicate(v) : null,
            where.Or is { } xo ? Array.ConvertAll(xo, w => From(w)) : null,
            where.And is { } xa ? Array.ConvertAll(xa, w => From(w)) : null,
            From(where.Not));
    }

    /// <summary>
    /// Only the $or and $and children decide here; name, value and $not are not consulted, so a
    /// node with no combinators accepts any index.
    /// </summary>
    public bool MatchesIndex(int index) {
        if (this._or is not null) {
            var anyMatch = false;
            foreach (var w in this._or) {
                if (w is not null && w.MatchesIndex(index)) {
                    anyMatch = true;
                    break;
                }
            }
            if (!anyMatch) return false;
        }
        if (this._and is not null) {
            foreach (var w in this._and) {
                if (w is not null && !w.MatchesIndex(index)) return false;
            }
        }
        return true;
    }

    public bool Matches(ICachedTag cache) {
        if (this._name is not null && !this._name.Matches(cache.Name)) return false;
        if (this._value is not null && !this._value.Matches(cache.Value)) return false;
        if (this._or is not null) {
            var anyMatch = false;
            foreach (var w in this._or) {
                if (w is not null && w.Matches(cache)) { anyMatch = true; break; }
            }
            if (!anyMatch) return false;
        }
        if (this._and is not null) {
            foreach (var w in this._and) {
                if (w is not null && !w.Matches(cache)) return false;
            }
        }
        if (this._not is not null && this._not.Matches(cache)) return false;
        return true;
    }
}
