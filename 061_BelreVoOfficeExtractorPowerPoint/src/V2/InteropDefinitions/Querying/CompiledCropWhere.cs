/*
 * Turns a deserialized crop query into an evaluator and tests cached crop values against it. From
 * copies the eight float predicates as they are and converts the nested $or, $and and $not queries
 * recursively, so the compiled tree has the same shape as the query. Matches then checks every
 * predicate that is set against the cached crop and applies the combinators after the field tests.
 * MatchesIndex is a separate position test that looks only at the $or and $and branches. A null
 * field anywhere means "no constraint".
 */
using System;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    public sealed class CompiledCropWhere
    {
        private readonly FloatPredicate _pictureOffsetX;

        private readonly FloatPredicate _pictureOffsetY;

        private readonly FloatPredicate _pictureWidth;

        private readonly FloatPredicate _pictureHeight;

        private readonly FloatPredicate _shapeLeft;

        private readonly FloatPredicate _shapeTop;

        private readonly FloatPredicate _shapeWidth;

        private readonly FloatPredicate _shapeHeight;

        /// <summary>
        /// Alternatives: at least one non-null entry must match. Null means no $or clause was
        /// given, which is different from an empty array.
        /// </summary>
        private readonly CompiledCropWhere[] _or;

        private readonly CompiledCropWhere[] _and;

        /// <summary>
        /// Negated sub-query: the candidate fails if this sub-query matches it.
        /// </summary>
        private readonly CompiledCropWhere _not;

        private CompiledCropWhere(FloatPredicate pictureOffsetX,FloatPredicate pictureOffsetY,FloatPredicate pictureWidth,FloatPredicate pictureHeight,FloatPredicate shapeLeft,FloatPredicate shapeTop,FloatPredicate shapeWidth,FloatPredicate shapeHeight,CompiledCropWhere[] or,CompiledCropWhere[] and,CompiledCropWhere not)
        {
            _pictureOffsetX = pictureOffsetX;
            _pictureOffsetY = pictureOffsetY;
            _pictureWidth = pictureWidth;
            _pictureHeight = pictureHeight;
            _shapeLeft = shapeLeft;
            _shapeTop = shapeTop;
            _shapeWidth = shapeWidth;
            _shapeHeight = shapeHeight;
            _or = or;
            _and = and;
            _not = not;
        }

        /// <summary>
        /// A null query yields null, and callers treat a null compiled query as "match everything".
        /// Float predicates need no compilation and are shared with the source query rather than
        /// wrapped.
        /// </summary>
        public static CompiledCropWhere From(CropWhere where)
        {
            if (where == null)
            {
                return null;
            }

            // Array.ConvertAll keeps array length and positions, and null entries compile to null
            // through the recursive From, so index i in _or still refers to $or[i].
            return new CompiledCropWhere(pictureOffsetX: where.PictureOffsetX,pictureOffsetY: where.PictureOffsetY,pictureWidth: where.PictureWidth,pictureHeight: where.PictureHeight,shapeLeft: where.ShapeLeft,shapeTop: where.ShapeTop,shapeWidth: where.ShapeWidth,shapeHeight: where.ShapeHeight,or: where.Or != null ? Array.ConvertAll(where.Or, w => From(w)) : null,and: where.And != null ? Array.ConvertAll(where.And, w => From(w)) : null,not: From(where.Not));
        }

        /// <summary>
        /// Tests only the candidate's position. Field predicates and _not are not consulted, so a
        /// query with no $or or $and accepts every index.
        /// </summary>
        public bool MatchesIndex(int index)
        {
            if ((_or != null))
            {
                var anyMatched = false;
                foreach (var element in _or)
                {
                    if ((element != null) && (element.MatchesIndex(index: index)))
                    {
                        anyMatched = true;
                        break;
                    }
                }

                // An $or that is empty, or whose entries are all null, leaves anyMatched false and
                // rejects the index, while an empty $and accepts it.
                if (!(anyMatched))
                {
                    return false;
                }
            }

            if ((_and != null))
            {
                foreach (var element in _and)
                {
                    if ((element != null) && (!element.MatchesIndex(index: index)))
                    {
                        return false;
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Checks run in a fixed order: the eight field predicates, then $or, $and and $not, and
        /// the method returns false at the first failure. The cache is read only for predicates
        /// that are set. For example, with only _shapeWidth set to a predicate that rejects 120, a
        /// crop whose ShapeWidth is 120 returns false before anything else is examined.
        /// </summary>
        public bool Matches(ICachedCrop cache)
        {
            if ((_pictureOffsetX != null) && (!(_pictureOffsetX.Matches(cache.PictureOffsetX))))
            {
                return false;
            }

            if ((_pictureOffsetY != null) && (!(_pictureOffsetY.Matches(cache.PictureOffsetY))))
            {
                return false;
            }

            if ((_pictureWidth != null) && (!(_pictureWidth.Matches(cache.PictureWidth))))
            {
                return false;
            }

            if ((_pictureHeight != null) && (!(_pictureHeight.Matches(cache.PictureHeight))))
            {
                return false;
            }

            if ((_shapeLeft != null) && (!(_shapeLeft.Matches(cache.ShapeLeft))))
            {
                return false;
            }

            if ((_shapeTop != null) && (!(_shapeTop.Matches(cache.ShapeTop))))
            {
                return false;
            }

            if ((_shapeWidth != null) && (!(_shapeWidth.Matches(cache.ShapeWidth))))
            {
                return false;
            }

            if ((_shapeHeight != null) && (!(_shapeHeight.Matches(cache.ShapeHeight))))
            {
                return false;
            }

            if ((_or != null))
            {
                var anyMatched = false;
                foreach (var element in _or)
                {
                    if ((element != null) && (element.Matches(cache: cache)))
                    {
                        anyMatched = true;
                        break;
                    }
                }

                if (!(anyMatched))
                {
                    return false;
                }
            }

            if ((_and != null))
            {
                foreach (var element in _and)
                {
                    if ((element != null) && (!element.Matches(cache: cache)))
                    {
                        return false;
                    }
                }
            }

            // Placed last, so $not runs only when every positive condition has already passed.
            if ((_not != null) && (_not.Matches(cache: cache)))
            {
                return false;
            }

            return true;
        }
    }
}
