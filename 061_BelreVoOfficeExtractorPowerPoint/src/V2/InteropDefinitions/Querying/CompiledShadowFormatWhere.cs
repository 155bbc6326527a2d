/*
 * Compiles a shadow-format filter and tests cached shadow formats against it. From turns
 * ShadowFormatWhere into this class: Style and Type get CompiledStringPredicate wrappers, the bool
 * and float predicates are kept as given, and ForeColor is compiled through
 * CompiledColorFormatWhere. The $or, $and and $not children are compiled recursively. Matches
 * checks every field predicate that is present, then the fore-colour filter, then the logical
 * branches, and returns false at the first failure. MatchesIndex consults only the $or and $and
 * children, since the class holds no index predicate.
 */
using System;
using System.Diagnostics.CodeAnalysis;

using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    /// <summary>
    /// Fields are readonly and set once by the private constructor, and a null field places no
    /// constraint on the shadow format.
    /// </summary>
    public sealed class CompiledShadowFormatWhere
    {

        private readonly BoolPredicate _visible;
        private readonly CompiledStringPredicate _style;
        private readonly CompiledStringPredicate _type;
        private readonly FloatPredicate _transparency;
        private readonly FloatPredicate _size;
        private readonly FloatPredicate _blur;
        private readonly FloatPredicate _offsetX;
        private readonly FloatPredicate _offsetY;
        private readonly BoolPredicate _rotateWithShape;
        private readonly BoolPredicate _obscured;
        /// <summary>
        /// A nested filter applied to the cached shadow's fore colour. It is evaluated after all
        /// the scalar predicates have passed.
        /// </summary>
        private readonly CompiledColorFormatWhere _foreColor;
        /// <summary>
        /// _or needs one non-null child to match, and _and needs every non-null child to match.
        /// _not rejects the shadow format when it matches.
        /// </summary>
        private readonly CompiledShadowFormatWhere[] _or;
        private readonly CompiledShadowFormatWhere[] _and;
        private readonly CompiledShadowFormatWhere _not;


        private CompiledShadowFormatWhere(
            BoolPredicate visible, CompiledStringPredicate style, CompiledStringPredicate type, FloatPredicate transparency, FloatPredicate size, FloatPredicate blur, FloatPredicate offsetX, FloatPredicate offsetY, BoolPredicate rotateWithShape, BoolPredicate obscured, CompiledColorFormatWhere foreColor, CompiledShadowFormatWhere[] or, CompiledShadowFormatWhere[] and, CompiledShadowFormatWhere not)
        {
            this._visible = visible;
            this._style = style;
            this._type = type;
            this._transparency = transparency;
            this._size = size;
            this._blur = blur;
            this._offsetX = offsetX;
            this._offsetY = offsetY;
            this._rotateWithShape = rotateWithShape;
            this._obscured = obscured;
            this._foreColor = foreColor;
            this._or = or;
            this._and = and;
            this._not = not;
        }
        #region Queryable Accessors

        #endregion

        /// <summary>
        /// Creates a CompiledShadowFormatWhere instance from the given ShadowFormatWhere.
        /// Returns null if given null.
        /// </summary>
        [return: NotNullIfNotNull("where")]
        public static CompiledShadowFormatWhere From(ShadowFormatWhere? where)
        {
            // Returning null for null lets the recursive calls on Not and on the $or/$and elements
            // accept missing sub-filters.
            if (where is null)
                return null;

            BoolPredicate visible = where.Visible;
            // Style and Type are compared as strings, so they alone are wrapped. A missing Style
            // or Type stays null, and Matches then skips that test.
            CompiledStringPredicate? style = where.Style is not null ? new CompiledStringPredicate(where.Style) : null;
            CompiledStringPredicate? type = where.Type is not null ? new CompiledStringPredicate(where.Type) : null;
            FloatPredicate transparency = where.Transparency;
            FloatPredicate size = where.Size;
            FloatPredicate blur = where.Blur;
            FloatPredicate offsetX = where.OffsetX;
            FloatPredicate offsetY = where.OffsetY;
            BoolPredicate rotateWithShape = where.RotateWithShape;
            BoolPredicate obscured = where.Obscured;
            CompiledColorFormatWhere foreColor = CompiledColorFormatWhere.From(where.ForeColor);
            // ConvertAll keeps the array's order and length, and null elements become null
            // children that the matching loops skip.
            CompiledShadowFormatWhere[]? or = where.Or is not null ? Array.ConvertAll(where.Or, w => From(w)) : null;
            CompiledShadowFormatWhere[]? and = where.And is not null ? Array.ConvertAll(where.And, w => From(w)) : null;
            CompiledShadowFormatWhere? not = CompiledShadowFormatWhere.From(where.Not);
            
            // The null-forgiving operators only quiet nullability warnings. Fields may still be
            // null and are checked at every use.
            return new CompiledShadowFormatWhere(visible, style!, type!, transparency, size, blur, offsetX, offsetY, rotateWithShape, obscured, foreColor, or!, and!, not!);
        }

        /// <summary>
        /// With neither $or nor $and set, every index passes. Only the children's own $or/$and
        /// structure can reject an index here.
        /// </summary>
        public bool MatchesIndex(int index)
        {

            if (this._or is not null)
            {
                var anyMatched = false;
                foreach (CompiledShadowFormatWhere? child in this._or)
                {
                    if (child is not null && child.MatchesIndex(index))
                    {
                        anyMatched = true;
                        break;
                    }
                }

                // An empty $or array, or one holding only nulls, leaves anyMatched false and
                // rejects every index.
                if (!anyMatched)
                    return false;
            }

            if (this._and is not null)
            {
                foreach (CompiledShadowFormatWhere? child in this._and)
                {
                    if (child is not null && !child.MatchesIndex(index))
                        return false;
                }
            }

            // else return true since everything matched
            return true;
        }
        /// <summary>
        /// Example: _visible accepts true, _blur accepts the cached blur, and _foreColor is set but
        /// cache.ForeColor is null. The bool and float tests pass, the fore-colour step returns
        /// false, and the $or/$and/$not branches are never reached.
        /// </summary>
        public bool Matches(ICachedShadowFormat cache)
        {
            if (this._visible is not null && !this._visible.Matches(cache.Visible))
                return false;
            // Style and Type are turned into text with ToString before matching. When the cached
            // value is null, the ?. operator passes null to the string predicate instead of
            // throwing.
            if (this._style is not null && !this._style.Matches(cache.Style?.ToString()))
                return false;
            if (this._type is not null && !this._type.Matches(cache.Type?.ToString()))
                return false;
            if (this._transparency is not null && !this._transparency.Matches(cache.Transparency))
                return false;
            if (this._size is not null && !this._size.Matches(cache.Size))
                return false;
            if (this._blur is not null && !this._blur.Matches(cache.Blur))
                return false;
            if (this._offsetX is not null && !this._offsetX.Matches(cache.OffsetX))
                return false;
            if (this._offsetY is not null && !this._offsetY.Matches(cache.OffsetY))
                return false;
            if (this._rotateWithShape is not null && !this._rotateWithShape.Matches(cache.RotateWithShape))
                return false;
            if (this._obscured is not null && !this._obscured.Matches(cache.Obscured))
                return false;
            if (this._foreColor is not null)
            {
                ICachedColorFormat? c = cache.ForeColor;
                // A fore-colour filter on a shadow with no cached fore colour counts as a miss.
                if (c is null)
                    return false;
                if (!this._foreColor.Matches(c))
                    return false;
            }

            if (this._or is not null)
            {
                var anyMatched = false;
                foreach (CompiledShadowFormatWhere? child in this._or)
                {
                    if (child is not null && child.Matches(cache))
                    {
                        anyMatched = true;
                        break;
                    }
                }

                // If no $or child matched, including when the array is empty, the shadow format is
                // rejected.
                if (!anyMatched)
                    return false;
            }

            if (this._and is not null)
            {
                foreach (CompiledShadowFormatWhere? child in this._and)
                {
                    if (child is not null && !child.Matches(cache))
                        return false;
                }
            }

            // $not is checked last. If it matches, it overturns an otherwise passing result.
            if (this._not is not null && this._not.Matches(cache))
                return false;

            // else return true since everything matched
            return true;
        }
    }
}
