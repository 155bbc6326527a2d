/*
 * Evaluates a slide query against one cached slide. From turns a deserialized SlideWhere into an
 * immutable tree: it wraps string predicates in CompiledStringPredicate, compiles each nested
 * object or collection query through that query type's own From, and recurses into the Or, And and
 * Not branches. Matches then checks the criteria in a fixed order and returns false at the first
 * unmet one, so a slide passes only when every non-null criterion holds. A null criterion imposes
 * no constraint. MatchesIndex checks position alone, and this class runs it that way on the
 * elements of its tag and shape collections.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Data;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using System;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    /// <summary>
    /// The constructor is private, so instances come only from From. All fields are readonly, so
    /// one compiled query can be evaluated against any number of slides.
    /// </summary>
    public sealed class CompiledSlideWhere
    {
        /// <summary>
        /// A null value in any criterion field means that criterion is not applied.
        /// </summary>
        private readonly IntPredicate _index;
        private readonly IntPredicate _slideId;
        private readonly CompiledStringPredicate _name;
        private readonly IntPredicate _slideNumber;
        private readonly CompiledStringPredicate _layout;
        private readonly CompiledDesignWhere _design;
        private readonly CompiledCustomLayoutWhere _customLayout;
        private readonly BoolPredicate _hidden;
        private readonly BoolPredicate _displayMasterShapes;
        private readonly BoolPredicate _followMasterBackground;
        private readonly CompiledFillFormatWhere _background;
        private readonly CompiledHeadersFootersWhere _headersFooters;
        private readonly CompiledNotesPageWhere _notesPage;
        private readonly CompiledTagWhere _tags;
        private readonly CompiledShapeWhere _shapes;
        /// <summary>
        /// At least one non-null _or entry must match, every non-null _and entry must match, and
        /// _not must fail to match.
        /// </summary>
        private readonly CompiledSlideWhere[] _or;
        private readonly CompiledSlideWhere[] _and;
        private readonly CompiledSlideWhere _not;

        private CompiledSlideWhere(IntPredicate index, IntPredicate slideId, CompiledStringPredicate name, IntPredicate slideNumber, CompiledStringPredicate layout, CompiledDesignWhere design, CompiledCustomLayoutWhere customLayout, BoolPredicate hidden, BoolPredicate displayMasterShapes, BoolPredicate followMasterBackground, CompiledFillFormatWhere background, CompiledHeadersFootersWhere headersFooters, CompiledNotesPageWhere notesPage, CompiledTagWhere tags, CompiledShapeWhere shapes, CompiledSlideWhere[] or, CompiledSlideWhere[] and, CompiledSlideWhere not)
        {
            _index = index;
            _slideId = slideId;
            _name = name;
            _slideNumber = slideNumber;
            _layout = layout;
            _design = design;
            _customLayout = customLayout;
            _hidden = hidden;
            _displayMasterShapes = displayMasterShapes;
            _followMasterBackground = followMasterBackground;
            _background = background;
            _headersFooters = headersFooters;
            _notesPage = notesPage;
            _tags = tags;
            _shapes = shapes;
            _or = or;
            _and = and;
            _not = not;
        }

        /// <summary>
        /// A null query compiles to null, and the recursive Or, And and Not conversion relies on
        /// this. A null entry in the Or or And arrays stays null after ConvertAll and is then
        /// skipped during matching. Int and bool predicates are stored as given, while string
        /// predicates are wrapped.
        /// </summary>
        public static CompiledSlideWhere From(SlideWhere @where)
        {
            if (@where is null) { return null; }
            return new
            (
                @where.Index,
                @where.SlideId,
                @where.Name is null ? null : new(@where.Name),
                @where.SlideNumber,
                @where.Layout is null ? null : new(@where.Layout),
                CompiledDesignWhere.From(@where.Design),
                CompiledCustomLayoutWhere.From(@where.CustomLayout),
                @where.Hidden,
                @where.DisplayMasterShapes,
                @where.FollowMasterBackground,
                CompiledFillFormatWhere.From(@where.Background),
                CompiledHeadersFootersWhere.From(@where.HeadersFooters),
                CompiledNotesPageWhere.From(@where.NotesPage),
                CompiledTagWhere.From(@where.Tags),
                CompiledShapeWhere.From(@where.Shapes),
                @where.Or is null ? null : Array.ConvertAll(@where.Or, w => From(w)),
                @where.And is null ? null : Array.ConvertAll(@where.And, w => From(w)),
                From(@where.Not)
            );
        }

        /// <summary>
        /// Verifies that the given zero-based index matches the statement.
        /// </summary>
        /// <param name="index">Index.</param>
        /// <returns>True if the value matches, false otherwise.</returns>
        public bool MatchesIndex(int index)
        {
            // Only the index predicate and the Or and And branches are consulted here, and every
            // other criterion, including _not, is left to Matches. Example: with no _index and an
            // _or of two entries whose index predicates accept 0 and 2, index 2 passes and index 1
            // returns false.
            if (_index is not null && !_index.Matches(index))
            {
                return false;
            }

            // An Or array that is empty or holds only nulls leaves matched false, so the statement
            // rejects every index.
            if (_or is not null)
            {
                var matched = false;

                foreach (var statement in _or)
                {
                    if (statement is not null)
                    {
                        if (statement.MatchesIndex(index))
                        {
                            matched = true;
                            break;
                        }
                    }
                }

                if (!matched)
                {
                    return false;
                }
            }

            // Null And entries are skipped, and an empty And array passes.
            if (_and is not null)
            {
                foreach (var statement in _and)
                {
                    if (statement is not null)
                    {
                        if (!statement.MatchesIndex(index))
                        {
                            return false;
                        }
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// The cache is read without a null check, so it must be non-null. Direct scalar criteria
        /// run first, then nested objects, then collections, then the Or, And and Not branches.
        /// Each step can only reject.
        /// </summary>
        public bool Matches(ICachedSlide cache)
        {
            if (_index is not null && !_index.Matches(cache.Index))
            {
                return false;
            }

            if (_slideId is not null && !_slideId.Matches(cache.SlideId))
            {
                return false;
            }

            if (_name is not null && !_name.Matches(cache.Name))
            {
                return false;
            }

            if (_slideNumber is not null && !_slideNumber.Matches(cache.SlideNumber))
            {
                return false;
            }

            // Layout is compared in its ToString form. A slide with no cached layout passes null
            // to the string predicate.
            if (_layout is not null && !_layout.Matches(cache.Layout?.ToString()))
            {
                return false;
            }

            // A nested query needs the nested object to exist: if the query constrains Design but
            // the slide has none, the slide fails rather than the criterion being skipped. The
            // custom layout, background, headers/footers and notes page follow the same rule
            // below.
            if (_design is not null)
            {
                var obj = cache.Design;

                if (obj is null)
                {
                    return false;
                }

                if (!_design.Matches(obj))
                {
                    return false;
                }
            }

            if (_customLayout is not null)
            {
                var obj = cache.CustomLayout;

                if (obj is null)
                {
                    return false;
                }

                if (!_customLayout.Matches(obj))
                {
                    return false;
                }
            }

            if (_hidden is not null && !_hidden.Matches(cache.Hidden))
            {
                return false;
            }

            if (_displayMasterShapes is not null && !_displayMasterShapes.Matches(cache.DisplayMasterShapes))
            {
                return false;
            }

            if (_followMasterBackground is not null && !_followMasterBackground.Matches(cache.FollowMasterBackground))
            {
                return false;
            }

            if (_background is not null)
            {
                var obj = cache.Background;

                if (obj is null)
                {
                    return false;
                }

                if (!_background.Matches(obj))
                {
                    return false;
                }
            }

            if (_headersFooters is not null)
            {
                var obj = cache.HeadersFooters;

                if (obj is null)
                {
                    return false;
                }

                if (!_headersFooters.Matches(obj))
                {
                    return false;
                }
            }

            if (_notesPage is not null)
            {
                var obj = cache.NotesPage;

                if (obj is null)
                {
                    return false;
                }

                if (!_notesPage.Matches(obj))
                {
                    return false;
                }
            }

            // A collection query succeeds when at least one element matches. That element must be
            // non-null, its position must pass the tag query's MatchesIndex, and the element must
            // pass Matches. A missing or empty collection fails.
            if (_tags is not null)
            {
                var collection = cache.Tags;

                if (collection is null)
                {
                    return false;
                }

                var matched = false;
                // index counts every position, nulls included, because it is incremented outside
                // the null check. Example: for tags [null, A, B], the query sees A at index 1 and
                // B at index 2.
                var index = 0;

                foreach (var entity in collection)
                {
                    if (entity is not null)
                    {
                        if (_tags.MatchesIndex(index) && _tags.Matches(entity))
                        {
                            matched = true;
                            break;
                        }
                    }

                    index++;
                }

                if (!matched)
                {
                    return false;
                }
            }

            // The slide's shapes use the same any-element rule as the tags: non-null, index
            // accepted, element matched. A missing or empty shape collection fails.
            if (_shapes is not null)
            {
                var collection = cache.Shapes;

                if (collection is null)
                {
                    return false;
                }

                var matched = false;
                var index = 0;

                foreach (var entity in collection)
                {
                    if (entity is not null)
                    {
                        if (_shapes.MatchesIndex(index) && _shapes.Matches(entity))
                        {
                            matched = true;
                            break;
                        }
                    }

                    index++;
                }

                if (!matched)
                {
                    return false;
                }
            }

            // Or and And run only after all direct criteria, each recursively against the same
            // cached slide. A branch therefore adds conditions to the ones above rather than
            // replacing them. An Or that is empty or holds only nulls fails.
            if (_or is not null)
            {
                var matched = false;

                foreach (var statement in _or)
                {
                    if (statement is not null)
                    {
                        if (statement.Matches(cache))
                        {
                            matched = true;
                            break;
                        }
                    }
                }

                if (!matched)
                {
                    return false;
                }
            }

            // Every non-null And entry must match the same slide. Null entries are skipped, and an
            // empty array passes.
            if (_and is not null)
            {
                foreach (var statement in _and)
                {
                    if (statement is not null)
                    {
                        if (!statement.Matches(cache))
                        {
                            return false;
                        }
                    }
                }
            }

            // The negation runs last. The slide fails if the whole nested statement matches it,
            // including that statement's own branches.
            if (_not is not null)
            {
                if (_not.Matches(cache))
                {
                    return false;
                }
            }

            return true;
        }
    }
}
