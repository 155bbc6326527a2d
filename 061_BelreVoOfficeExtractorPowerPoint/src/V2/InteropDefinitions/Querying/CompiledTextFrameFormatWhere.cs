/*
 * Compiles a TextFrameFormatWhere filter into a matcher for cached text-frame formats. AutoSize,
 * Orientation and VerticalAnchor are matched as strings through CompiledStringPredicate. Margins
 * and bounds use float predicates, and word wrap uses a bool predicate. Children under $or, $and
 * and $not are compiled recursively. Matches applies the set field predicates first and then the
 * combinators, stopping at the first failure, while MatchesIndex looks only at the combinators.
 */
using System;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;

public sealed class CompiledTextFrameFormatWhere {
    /// <summary>
    /// The three string predicates here test the textual form of values that Matches obtains with
    /// ToString.
    /// </summary>
    private readonly CompiledStringPredicate _autoSize;
    private readonly FloatPredicate _marginBottom;
    private readonly FloatPredicate _marginLeft;
    private readonly FloatPredicate _marginRight;
    private readonly FloatPredicate _marginTop;
    private readonly CompiledStringPredicate _orientation;
    private readonly CompiledStringPredicate _verticalAnchor;
    private readonly BoolPredicate _wordWrap;
    private readonly FloatPredicate _boundLeft;
    private readonly FloatPredicate _boundTop;
    private readonly FloatPredicate _boundHeight;
    private readonly FloatPredicate _boundWidth;
    /// <summary>
    /// Compiled $or branches; null when the filter had none, and null entries stand for absent
    /// filters.
    /// </summary>
    private readonly CompiledTextFrameFormatWhere[] _or;
    private readonly CompiledTextFrameFormatWhere[] _and;
    private readonly CompiledTextFrameFormatWhere _not;

    private CompiledTextFrameFormatWhere(
        CompiledStringPredicate autoSize,
        FloatPredicate marginBottom,
        FloatPredicate marginLeft,
        FloatPredicate marginRight,
        FloatPredicate marginTop,
        CompiledStringPredicate orientation,
        CompiledStringPredicate verticalAnchor,
        BoolPredicate wordWrap,
        FloatPredicate boundLeft,
        FloatPredicate boundTop,
        FloatPredicate boundHeight,
        FloatPredicate boundWidth,
        CompiledTextFrameFormatWhere[] or,
        CompiledTextFrameFormatWhere[] and,
        CompiledTextFrameFormatWhere not)
    {
        this._autoSize = autoSize;
        this._marginBottom = marginBottom;
        this._marginLeft = marginLeft;
        this._marginRight = marginRight;
        this._marginTop = marginTop;
        this._orientation = orientation;
        this._verticalAnchor = verticalAnchor;
        this._wordWrap = wordWrap;
        this._boundLeft = boundLeft;
        this._boundTop = boundTop;
        this._boundHeight = boundHeight;
        this._boundWidth = boundWidth;
        this._or = or;
        this._and = and;
        this._not = not;
    }

    public static CompiledTextFrameFormatWhere From(TextFrameFormatWhere where) {
        // Returns null for a null filter, so recursive calls on absent children need no extra
        // check.
        if (where == null) return null;
        // Float and bool predicates are passed through unchanged; only the string predicates are
        // wrapped.
        return new CompiledTextFrameFormatWhere(
            where.AutoSize is { } a ? new CompiledStringPredicate(a) : null,
            where.MarginBottom,
            where.MarginLeft,
            where.MarginRight,
            where.MarginTop,
            where.Orientation is { } o ? new CompiledStringPredicate(o) : null,
            where.VerticalAnchor is { } va ? new CompiledStringPredicate(va) : null,
            where.WordWrap,
            where.BoundLeft,
            where.BoundTop,
            where.BoundHeight,
            where.BoundWidth,
            where.Or is { } xo ? Array.ConvertAll(xo, w => From(w)) : null,
            where.And is { } xa ? Array.ConvertAll(xa, w => From(w)) : null,
            From(where.Not));
    }

    /// <summary>
    /// Evaluates only the $or and $and subtrees against an index; a node with neither accepts every
    /// index, and an $or with no non-null child rejects it.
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

    /// <summary>
    /// Every non-null field predicate must accept its cached value before the $or, $and and $not
    /// subtrees are tried; unset fields impose nothing.
    /// </summary>
    public bool Matches(ICachedTextFrameFormat cache) {
        // The null-conditional ToString hands a null string to the predicate when the cached
        // AutoSize is missing, instead of throwing.
        if (this._autoSize is not null && !this._autoSize.Matches(cache.AutoSize?.ToString())) return false;
        if (this._marginBottom is not null && !this._marginBottom.Matches(cache.MarginBottom)) return false;
        if (this._marginLeft is not null && !this._marginLeft.Matches(cache.MarginLeft)) return false;
        if (this._marginRight is not null && !this._marginRight.Matches(cache.MarginRight)) return false;
        if (this._marginTop is not null && !this._marginTop.Matches(cache.MarginTop)) return false;
        if (this._orientation is not null && !this._orientation.Matches(cache.Orientation?.ToString())) return false;
        if (this._verticalAnchor is not null && !this._verticalAnchor.Matches(cache.VerticalAnchor?.ToString())) return false;
        if (this._wordWrap is not null && !this._wordWrap.Matches(cache.WordWrap)) return false;
        if (this._boundLeft is not null && !this._boundLeft.Matches(cache.BoundLeft)) return false;
        if (this._boundTop is not null && !this._boundTop.Matches(cache.BoundTop)) return false;
        if (this._boundHeight is not null && !this._boundHeight.Matches(cache.BoundHeight)) return false;
        if (this._boundWidth is not null && !this._boundWidth.Matches(cache.BoundWidth)) return false;
        // At least one non-null branch must match; an empty $or therefore fails every cache.
        if (this._or is not null) {
            var anyMatch = false;
            foreach (var w in this._or) {
                if (w is not null && w.Matches(cache)) { anyMatch = true; break; }
            }
            if (!anyMatch) return false;
        }
        // Each non-null $and branch must match; an empty $and passes.
        if (this._and is not null) {
            foreach (var w in this._and) {
                if (w is not null && !w.Matches(cache)) return false;
            }
        }
        // A cache accepted by the negated subtree is rejected.
        if (this._not is not null && this._not.Matches(cache)) return false;
        return true;
    }
}
