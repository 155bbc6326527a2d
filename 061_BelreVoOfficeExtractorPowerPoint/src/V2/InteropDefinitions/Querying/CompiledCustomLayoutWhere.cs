/*
 * Compiles a custom-layout query into an evaluator and runs it against cached layout data. From
 * wraps string predicates in CompiledStringPredicate and compiles nested master, fill,
 * headers/footers, shape and combinator queries through their own From methods, so one call
 * compiles the whole tree. There are three entry points: MatchesIndex tests the layout's own
 * position, MatchesParentMasterIndex tests the parent master's position, and Matches tests the
 * cached content. The first two look only at the position-related parts of the query and can be
 * used before any content is read. A null part of the query places no constraint.
 */
using System;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    public sealed class CompiledCustomLayoutWhere
    {
        /// <summary>
        /// Compiled query on the layout's master. It is used both for the master's position in
        /// MatchesParentMasterIndex and for its content in Matches.
        /// </summary>
        private readonly CompiledMasterWhere _parentMaster;

        /// <summary>
        /// Name and MatchingName are compiled once here so each call to Matches can reuse them.
        /// </summary>
        private readonly CompiledStringPredicate _name;

        private readonly FloatPredicate _height;

        private readonly FloatPredicate _width;

        private readonly CompiledStringPredicate _matchingName;

        private readonly BoolPredicate _preserved;

        private readonly BoolPredicate _displayMasterShapes;

        private readonly BoolPredicate _followMasterBackground;

        private readonly CompiledFillFormatWhere _background;

        private readonly CompiledHeadersFootersWhere _headersFooters;

        private readonly CompiledShapeWhere _shapes;

        private readonly CompiledCustomLayoutWhere[] _or;

        private readonly CompiledCustomLayoutWhere[] _and;

        private readonly CompiledCustomLayoutWhere _not;

        private CompiledCustomLayoutWhere(CompiledMasterWhere parentMaster,CompiledStringPredicate name,FloatPredicate height,FloatPredicate width,CompiledStringPredicate matchingName,BoolPredicate preserved,BoolPredicate displayMasterShapes,BoolPredicate followMasterBackground,CompiledFillFormatWhere background,CompiledHeadersFootersWhere headersFooters,CompiledShapeWhere shapes,CompiledCustomLayoutWhere[] or,CompiledCustomLayoutWhere[] and,CompiledCustomLayoutWhere not)
        {
            _parentMaster = parentMaster;
            _name = name;
            _height = height;
            _width = width;
            _matchingName = matchingName;
            _preserved = preserved;
            _displayMasterShapes = displayMasterShapes;
            _followMasterBackground = followMasterBackground;
            _background = background;
            _headersFooters = headersFooters;
            _shapes = shapes;
            _or = or;
            _and = and;
            _not = not;
        }

        /// <summary>
        /// Returns null for a null query. Each nested query compiles to null when absent, and
        /// $or/$and entries keep their positions, with null entries staying null.
        /// </summary>
        public static CompiledCustomLayoutWhere From(CustomLayoutWhere where)
        {
            if (where == null)
            {
                return null;
            }

            return new CompiledCustomLayoutWhere(parentMaster: CompiledMasterWhere.From(where.ParentMaster),name: where.Name != null ? new CompiledStringPredicate(where.Name) : null,height: where.Height,width: where.Width,matchingName: where.MatchingName != null ? new CompiledStringPredicate(where.MatchingName) : null,preserved: where.Preserved,displayMasterShapes: where.DisplayMasterShapes,followMasterBackground: where.FollowMasterBackground,background: CompiledFillFormatWhere.From(where.Background),headersFooters: CompiledHeadersFootersWhere.From(where.HeadersFooters),shapes: CompiledShapeWhere.From(where.Shapes),or: where.Or != null ? Array.ConvertAll(where.Or, w => From(w)) : null,and: where.And != null ? Array.ConvertAll(where.And, w => From(w)) : null,not: From(where.Not));
        }

        /// <summary>
        /// Position test for the layout itself. Only $or and $and take part: all other fields,
        /// including _not, are ignored, so a query with neither accepts any index.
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
        /// The parent master's index must satisfy _parentMaster.MatchesIndex, and the same test
        /// runs recursively through $or (any one must pass) and $and (all must pass). For example,
        /// if $or has two entries and only the second accepts master index 3, index 3 passes the
        /// $or step.
        /// </summary>
        public bool MatchesParentMasterIndex(int index)
        {
            if ((_parentMaster != null) && (!(_parentMaster.MatchesIndex(index: index))))
            {
                return false;
            }

            if ((_or != null))
            {
                var anyMatched = false;
                foreach (var element in _or)
                {
                    if ((element != null) && (element.MatchesParentMasterIndex(index: index)))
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
                    if ((element != null) && (!element.MatchesParentMasterIndex(index: index)))
                    {
                        return false;
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Scalar predicates are applied directly to cached values. A nested query fails the layout
        /// when the corresponding cached object is null and otherwise delegates to that query's
        /// Matches. Checks stop at the first failure, in the order of the fields, then $or, $and
        /// and $not.
        /// </summary>
        public bool Matches(ICachedCustomLayout cache)
        {
            // When the query asks about the parent master but the cache has none, the layout is
            // rejected rather than skipped.
            if (_parentMaster != null)
            {
                var cachedParentMaster = cache.ParentMaster;
                if (cachedParentMaster == null)
                {
                    return false;
                }

                if (!(_parentMaster.Matches(cachedParentMaster)))
                {
                    return false;
                }
            }

            if ((_name != null) && (!(_name.Matches(cache.Name))))
            {
                return false;
            }

            if ((_height != null) && (!(_height.Matches(cache.Height))))
            {
                return false;
            }

            if ((_width != null) && (!(_width.Matches(cache.Width))))
            {
                return false;
            }

            if ((_matchingName != null) && (!(_matchingName.Matches(cache.MatchingName))))
            {
                return false;
            }

            if ((_preserved != null) && (!(_preserved.Matches(cache.Preserved))))
            {
                return false;
            }

            if ((_displayMasterShapes != null) && (!(_displayMasterShapes.Matches(cache.DisplayMasterShapes))))
            {
                return false;
            }

            if ((_followMasterBackground != null) && (!(_followMasterBackground.Matches(cache.FollowMasterBackground))))
            {
                return false;
            }

            if (_background != null)
            {
                var cachedBackground = cache.Background;
                if (cachedBackground == null)
                {
                    return false;
                }

                if (!(_background.Matches(cachedBackground)))
                {
                    return false;
                }
            }

            if (_headersFooters != null)
            {
                var cachedHeadersFooters = cache.HeadersFooters;
                if (cachedHeadersFooters == null)
                {
                    return false;
                }

                if (!(_headersFooters.Matches(cachedHeadersFooters)))
                {
                    return false;
                }
            }

            // Any-match over the shapes: the layout passes if at least one non-null shape passes
            // both the shape query's position test and its content test. An empty shape collection
            // fails.
            if (_shapes != null)
            {
                var cachedShapes = cache.Shapes;
                if (cachedShapes == null)
                {
                    return false;
                }

                var anyMatched = false;
                // The index counts every element, nulls included, so positions match the cached
                // collection. For example, in [null, A, B], shape A is tested as index 1.
                var index = 0;
                foreach (var element in cachedShapes)
                {
                    if ((element != null) && (_shapes.MatchesIndex(index: index)) && (_shapes.Matches(element)))
                    {
                        anyMatched = true;
                        break;
                    }

                    index++;
                }

                if (!(anyMatched))
                {
                    return false;
                }
            }

            // An empty or all-null $or rejects the layout, while an empty $and accepts it.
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

            // Evaluated only after every positive check has passed, and it inverts the sub-query's
            // full Matches result.
            if ((_not != null) && (_not.Matches(cache: cache)))
            {
                return false;
            }

            return true;
        }
    }
}
