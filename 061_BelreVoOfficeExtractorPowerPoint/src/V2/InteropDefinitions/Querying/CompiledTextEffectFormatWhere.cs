/*
 * Compiles a TextEffectFormatWhere filter into a matcher for cached text-effect formats. Bool and
 * float predicates are kept as the same objects the filter holds. The font name is wrapped in
 * CompiledStringPredicate, and From compiles the $or, $and and $not children recursively. Matches
 * tests each set field in a fixed order, then the combinators, and returns false at the first
 * failure. MatchesIndex consults only the combinators.
 */
using System;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;

public sealed class CompiledTextEffectFormatWhere {
    private readonly BoolPredicate _fontBold;
    private readonly BoolPredicate _fontItalic;
    private readonly FloatPredicate _tracking;
    private readonly BoolPredicate _rotatedChars;
    private readonly BoolPredicate _normalizedHeight;
    private readonly BoolPredicate _kernedPairs;
    private readonly FloatPredicate _fontSize;
    private readonly CompiledStringPredicate _fontName;
    private readonly CompiledTextEffectFormatWhere[] _or;
    private readonly CompiledTextEffectFormatWhere[] _and;
    private readonly CompiledTextEffectFormatWhere _not;

    private CompiledTextEffectFormatWhere(
        BoolPredicate fontBold,
        BoolPredicate fontItalic,
        FloatPredicate tracking,
        BoolPredicate rotatedChars,
        BoolPredicate normalizedHeight,
        BoolPredicate kernedPairs,
        FloatPredicate fontSize,
        CompiledStringPredicate fontName,
        CompiledTextEffectFormatWhere[] or,
        CompiledTextEffectFormatWhere[] and,
        CompiledTextEffectFormatWhere not)
    {
        this._fontBold = fontBold;
        this._fontItalic = fontItalic;
        this._tracking = tracking;
        this._rotatedChars = rotatedChars;
        this._normalizedHeight = normalizedHeight;
        this._kernedPairs = kernedPairs;
        this._fontSize = fontSize;
        this._fontName = fontName;
        this._or = or;
        this._and = and;
        this._not = not;
    }

    public static CompiledTextEffectFormatWhere From(TextEffectFormatWhere where) {
        // Null input yields null, so a missing $not or a null array entry simply becomes an absent
        // child.
        if (where == null) return null;
        return new CompiledTextEffectFormatWhere(
            where.FontBold,
            where.FontItalic,
            where.Tracking,
            where.RotatedChars,
            where.NormalizedHeight,
            where.KernedPairs,
            where.FontSize,
            where.FontName is { } fn ? new CompiledStringPredicate(fn) : null,
            where.Or is { } xo ? Array.ConvertAll(xo, w => From(w)) : null,
            where.And is { } xa ? Array.ConvertAll(xa, w => From(w)) : null,
            From(where.Not));
    }

    public bool MatchesIndex(int index) {
        if (this._or is not null) {
            var anyMatch = false;
            foreach (var w in this._or) {
                // Null children are skipped, so an $or made only of nulls, like an empty one,
                // never matches.
                if (w is not null && w.MatchesIndex(index)) {
                    anyMatch = true;
                    break;
                }
            }
            if (!anyMatch) return false;
        }
        // All non-null $and children must accept the index; an empty or all-null array accepts it.
        if (this._and is not null) {
            foreach (var w in this._and) {
                if (w is not null && !w.MatchesIndex(index)) return false;
            }
        }
        return true;
    }

    /// <summary>
    /// Field checks run before the combinators. For example, with FontBold set and $or [A, B], a
    /// format whose bold state fails FontBold returns false without evaluating A or B. A format
    /// that passes FontBold still needs A or B to match.
    /// </summary>
    public bool Matches(ICachedTextEffectFormat cache) {
        if (this._fontBold is not null && !this._fontBold.Matches(cache.FontBold)) return false;
        if (this._fontItalic is not null && !this._fontItalic.Matches(cache.FontItalic)) return false;
        if (this._tracking is not null && !this._tracking.Matches(cache.Tracking)) return false;
        if (this._rotatedChars is not null && !this._rotatedChars.Matches(cache.RotatedChars)) return false;
        if (this._normalizedHeight is not null && !this._normalizedHeight.Matches(cache.NormalizedHeight)) return false;
        if (this._kernedPairs is not null && !this._kernedPairs.Matches(cache.KernedPairs)) return false;
        if (this._fontSize is not null && !this._fontSize.Matches(cache.FontSize)) return false;
        if (this._fontName is not null && !this._fontName.Matches(cache.FontName)) return false;
        if (this._or is not null) {
            var anyMatch = false;
            foreach (var w in this._or) {
                // Stops at the first child that matches.
                if (w is not null && w.Matches(cache)) { anyMatch = true; break; }
            }
            if (!anyMatch) return false;
        }
        if (this._and is not null) {
            foreach (var w in this._and) {
                if (w is not null && !w.Matches(cache)) return false;
            }
        }
        // $not is checked last and inverts its subtree: the cache is rejected if the negated
        // filter accepts it.
        if (this._not is not null && this._not.Matches(cache)) return false;
        return true;
    }
}
