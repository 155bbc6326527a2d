/*
 * Compiled form of a WindowWhere filter, used to test cached windows. From keeps the bool and
 * float predicates as given, wraps caption and window state in CompiledStringPredicate, compiles
 * the nested view filter with CompiledViewWhere and recursively compiles $or, $and and $not. One
 * filter tree can therefore reach from a window to its view and on to that view's active slide.
 * Matches checks the fields that are set in a fixed order and returns false at the first mismatch,
 * then applies the logical branches. Fields left null add no condition, and MatchesIndex looks
 * only at the $or and $and branches.
 */
using System;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    public sealed class CompiledWindowWhere
    {
        /// <summary>
        /// Each field is null when the matching WindowWhere property was absent, and Matches reads
        /// null as no constraint.
        /// </summary>
        private readonly BoolPredicate _active;
        private readonly CompiledStringPredicate _caption;
        private readonly CompiledStringPredicate _windowState;
        private readonly FloatPredicate _width;
        private readonly FloatPredicate _height;
        private readonly FloatPredicate _top;
        private readonly FloatPredicate _left;
        private readonly CompiledViewWhere _view;
        private readonly CompiledWindowWhere[] _or;
        private readonly CompiledWindowWhere[] _and;
        private readonly CompiledWindowWhere _not;

        private CompiledWindowWhere(BoolPredicate active, CompiledStringPredicate caption, CompiledStringPredicate windowState, FloatPredicate width, FloatPredicate height, FloatPredicate top, FloatPredicate left, CompiledViewWhere view, CompiledWindowWhere[] or, CompiledWindowWhere[] and, CompiledWindowWhere not)
        {
            _active = active;
            _caption = caption;
            _windowState = windowState;
            _width = width;
            _height = height;
            _top = top;
            _left = left;
            _view = view;
            _or = or;
            _and = and;
            _not = not;
        }

        public static CompiledWindowWhere From(WindowWhere where)
        {
            if(where == null)
            {
                return null;
            }

            BoolPredicate compiledActive = where.Active;
            // Caption and window state are the string-valued conditions, so only they are wrapped;
            // the other predicates are stored as the raw objects from the query.
            CompiledStringPredicate compiledCaption = where.Caption != null
                ? new CompiledStringPredicate(where.Caption)
                : null;
            CompiledStringPredicate compiledWindowState = where.WindowState != null
                ? new CompiledStringPredicate(where.WindowState)
                : null;
            FloatPredicate compiledWidth = where.Width;
            FloatPredicate compiledHeight = where.Height;
            FloatPredicate compiledTop = where.Top;
            FloatPredicate compiledLeft = where.Left;
            CompiledViewWhere compiledView = CompiledViewWhere.From(where.View);

            WindowWhere[] rawOrNested = where.Or;
            // Nested nodes keep their array positions, and null entries stay null because
            // From(null) returns null.
            CompiledWindowWhere[] compiledOrNested = rawOrNested != null
                ? Array.ConvertAll(rawOrNested, nested => From(nested))
                : null;

            WindowWhere[] rawAndNested = where.And;
            CompiledWindowWhere[] compiledAndNested = rawAndNested != null
                ? Array.ConvertAll(rawAndNested, nested => From(nested))
                : null;

            CompiledWindowWhere compiledNot = From(where.Not);

            return new CompiledWindowWhere(compiledActive, compiledCaption, compiledWindowState, compiledWidth, compiledHeight, compiledTop, compiledLeft, compiledView, compiledOrNested, compiledAndNested, compiledNot);
        }

        /// <summary>
        /// With no $or and no $and branches, every index matches. An $or array that is empty or
        /// holds only nulls matches no index.
        /// </summary>
        public bool MatchesIndex(int index)
        {
            if(_or != null)
            {
                bool matchedAny = false;
                foreach(CompiledWindowWhere branch in _or)
                {
                    if(branch != null && branch.MatchesIndex(index))
                    {
                        matchedAny = true;
                        break;
                    }
                }
                if(!matchedAny)
                {
                     return false;
                }
            }

            if(_and != null)
            {
                foreach(CompiledWindowWhere branch in _and)
                {
                    if(branch != null && !branch.MatchesIndex(index))
                    {
                        return false;
                    }
                }
            }

            return true;
        }

        public bool Matches(ICachedWindow cache)
        {
            if(_active != null && !_active.Matches(cache.Active))
            {
                return false;
            }

            if(_caption != null && !_caption.Matches(cache.Caption))
            {
                return false;
            }

            // WindowState is matched through its string form, so the predicate compares text
            // rather than the underlying value; a null state passes null.
            if(_windowState != null && !_windowState.Matches(cache.WindowState?.ToString()))
            {
                return false;
            }

            // Width, height, top and left are each tested against their own float predicate, and
            // every one of them that is set must pass.
            if(_width != null && !_width.Matches(cache.Width))
            {
                return false;
            }

            if(_height != null && !_height.Matches(cache.Height))
            {
                return false;
            }

            if(_top != null && !_top.Matches(cache.Top))
            {
                return false;
            }

            if(_left != null && !_left.Matches(cache.Left))
            {
                return false;
            }

            if(_view != null)
            {
                // A set view filter rejects a window whose View is null or is not an ICachedView
                // before the nested filter runs.
                if(!(cache.View is ICachedView cachedView))
                {
                    return false;
                }
                if(!_view.Matches(cachedView))
                {
                    return false;
                }
            }

            // One matching non-null $or branch is enough; null branches never count.
            if(_or != null)
            {
                bool matchedAny = false;
                foreach(CompiledWindowWhere branch in _or)
                {
                    if(branch != null && branch.Matches(cache))
                    {
                        matchedAny = true;
                        break;
                    }
                }
                if(!matchedAny)
                {
                    return false;
                }
            }

            if(_and != null)
            {
                foreach(CompiledWindowWhere branch in _and)
                {
                    // Null $and entries are skipped, so they never reject a window.
                    if(branch != null && !branch.Matches(cache))
                    {
                        return false;
                    }
                }
            }

            // $not is checked last and inverts its nested filter: a window that the nested filter
            // accepts is rejected here.
            if(_not != null && _not.Matches(cache))
            {
                return false;
            }

            return true;
        }
    }
}
