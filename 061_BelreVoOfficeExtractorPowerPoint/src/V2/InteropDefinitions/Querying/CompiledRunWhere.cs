/*
 * Holds a run filter in a form ready to evaluate and tests runs against it. From turns a
 * deserialized RunWhere tree into this class. It wraps the text predicate in
 * CompiledStringPredicate, compiles the parent, format and $or/$and/$not filters recursively, and
 * keeps the numeric predicates as given. Matches then walks a cached run and rejects it at the
 * first field predicate, nested filter or logical branch that fails. The three index methods each
 * check a single integer against one predicate and the $or/$and children, so a bare index can be
 * tested without an ICachedRun.
 */
using System;
using System.Diagnostics.CodeAnalysis;

using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    /// <summary>
    /// All fields are readonly and set once by the private constructor, so a compiled filter does
    /// not change after From returns it. Any field may be null, and a null field places no
    /// constraint on a run.
    /// </summary>
    public sealed class CompiledRunWhere
    {

        private readonly CompiledParagraphWhere _parentParagraph;
        private readonly CompiledTextFrameWhere _parentTextFrame;
        private readonly IntPredicate _index;
        private readonly CompiledStringPredicate _text;
        private readonly IntPredicate _start;
        private readonly IntPredicate _length;
        private readonly FloatPredicate _boundLeft;
        private readonly FloatPredicate _boundTop;
        private readonly FloatPredicate _boundHeight;
        private readonly FloatPredicate _boundWidth;
        private readonly CompiledRunFormatWhere _runFormat;
        /// <summary>
        /// _or passes when at least one non-null child matches, and _and passes when every non-null
        /// child matches. _not rejects whatever it matches. A null array or a null _not means that
        /// branch is absent.
        /// </summary>
        private readonly CompiledRunWhere[] _or;
        private readonly CompiledRunWhere[] _and;
        private readonly CompiledRunWhere _not;


        private CompiledRunWhere(
            CompiledParagraphWhere parentParagraph, CompiledTextFrameWhere parentTextFrame, IntPredicate index, CompiledStringPredicate text, IntPredicate start, IntPredicate length, FloatPredicate boundLeft, FloatPredicate boundTop, FloatPredicate boundHeight, FloatPredicate boundWidth, CompiledRunFormatWhere runFormat, CompiledRunWhere[] or, CompiledRunWhere[] and, CompiledRunWhere not)
        {
            this._parentParagraph = parentParagraph;
            this._parentTextFrame = parentTextFrame;
            this._index = index;
            this._text = text;
            this._start = start;
            this._length = length;
            this._boundLeft = boundLeft;
            this._boundTop = boundTop;
            this._boundHeight = boundHeight;
            this._boundWidth = boundWidth;
            this._runFormat = runFormat;
            this._or = or;
            this._and = and;
            this._not = not;
        }
        #region Queryable Accessors

        #endregion

        /// <summary>
        /// Creates a CompiledRunWhere instance from the given RunWhere.
        /// Returns null if given null.
        /// </summary>
        [return: NotNullIfNotNull("where")]
        public static CompiledRunWhere From(RunWhere? where)
        {
            // Returning null for null input is what lets the nested From calls below pass optional
            // sub-filters and array elements straight through.
            if (where is null)
                return null;

            CompiledParagraphWhere parentParagraph = CompiledParagraphWhere.From(where.ParentParagraph);
            CompiledTextFrameWhere parentTextFrame = CompiledTextFrameWhere.From(where.ParentTextFrame);
            IntPredicate index = where.Index;
            // Only the text predicate needs wrapping. A missing Text stays null, so Matches skips
            // the text test instead of failing it.
            CompiledStringPredicate? text = where.Text is not null ? new CompiledStringPredicate(where.Text) : null;
            IntPredicate start = where.Start;
            IntPredicate length = where.Length;
            FloatPredicate boundLeft = where.BoundLeft;
            FloatPredicate boundTop = where.BoundTop;
            FloatPredicate boundHeight = where.BoundHeight;
            FloatPredicate boundWidth = where.BoundWidth;
            CompiledRunFormatWhere runFormat = CompiledRunFormatWhere.From(where.RunFormat);
            // ConvertAll keeps the array's length and element order. A null element becomes a null
            // child, because From(null) returns null, and every matching loop skips null children.
            CompiledRunWhere[]? or = where.Or is not null ? Array.ConvertAll(where.Or, w => From(w)) : null;
            CompiledRunWhere[]? and = where.And is not null ? Array.ConvertAll(where.And, w => From(w)) : null;
            CompiledRunWhere? not = CompiledRunWhere.From(where.Not);
            
            // The null-forgiving operators only silence nullability warnings. The fields can still
            // hold null, and every method below checks for that before using them.
            return new CompiledRunWhere(parentParagraph, parentTextFrame, index, text!, start, length, boundLeft, boundTop, boundHeight, boundWidth, runFormat, or!, and!, not!);
        }

        /// <summary>
        /// Checks only _index and the $or/$and children; the text, bounds, format and parent
        /// predicates play no part. Example: with _index null and _or holding A and B,
        /// MatchesIndex(3) passes the $or test if A or B accepts 3, and then each non-null $and
        /// child must also accept 3.
        /// </summary>
        public bool MatchesIndex(int index)
        {
            if (this._index is not null && !this._index.Matches(index))
                return false;

            if (this._or is not null)
            {
                var anyMatched = false;
                foreach (CompiledRunWhere? child in this._or)
                {
                    if (child is not null && child.MatchesIndex(index))
                    {
                        anyMatched = true;
                        break;
                    }
                }

                // An empty $or array, or one holding only nulls, leaves anyMatched false and so
                // rejects every index.
                if (!anyMatched)
                    return false;
            }

            if (this._and is not null)
            {
                foreach (CompiledRunWhere? child in this._and)
                {
                    if (child is not null && !child.MatchesIndex(index))
                        return false;
                }
            }

            // else return true since everything matched
            return true;
        }
        /// <summary>
        /// This has the same shape as MatchesIndex. It delegates the parent paragraph's own check
        /// to CompiledParagraphWhere.MatchesIndex and recurses through the $or/$and children with
        /// this method.
        /// </summary>
        public bool MatchesParentParagraphIndex(int index)
        {
            if (this._parentParagraph is not null && !this._parentParagraph.MatchesIndex(index))
                return false;

            if (this._or is not null)
            {
                var anyMatched = false;
                foreach (CompiledRunWhere? child in this._or)
                {
                    if (child is not null && child.MatchesParentParagraphIndex(index))
                    {
                        anyMatched = true;
                        break;
                    }
                }

                if (!anyMatched)
                    return false;
            }

            if (this._and is not null)
            {
                foreach (CompiledRunWhere? child in this._and)
                {
                    if (child is not null && !child.MatchesParentParagraphIndex(index))
                        return false;
                }
            }

            // else return true since everything matched
            return true;
        }
        /// <summary>
        /// This mirrors MatchesParentParagraphIndex, but it uses the text-frame filter's
        /// MatchesIndex for both the local check and the recursion.
        /// </summary>
        public bool MatchesParentTextFrameIndex(int index)
        {
            if (this._parentTextFrame is not null && !this._parentTextFrame.MatchesIndex(index))
                return false;

            if (this._or is not null)
            {
                var anyMatched = false;
                foreach (CompiledRunWhere? child in this._or)
                {
                    if (child is not null && child.MatchesParentTextFrameIndex(index))
                    {
                        anyMatched = true;
                        break;
                    }
                }

                if (!anyMatched)
                    return false;
            }

            if (this._and is not null)
            {
                foreach (CompiledRunWhere? child in this._and)
                {
                    if (child is not null && !child.MatchesParentTextFrameIndex(index))
                        return false;
                }
            }

            // else return true since everything matched
            return true;
        }
        /// <summary>
        /// Tests each constraint that is present, in turn, and returns false at the first failure.
        /// Later checks, including recursion into $or, $and and $not children, therefore run only
        /// after every earlier check has passed.
        /// </summary>
        public bool Matches(ICachedRun cache)
        {
            if (this._parentParagraph is not null)
            {
                ICachedParagraph? parent = cache.ParentParagraph;
                // When a parent-paragraph filter is present but the run has no parent paragraph,
                // the run counts as a miss, not a pass.
                if (parent is null)
                    return false;
                if (!this._parentParagraph.Matches(parent))
                    return false;
            }
            if (this._parentTextFrame is not null)
            {
                ICachedTextFrame? parent = cache.ParentTextFrame;
                // A text-frame filter applied to a run with no parent text frame rejects the run.
                if (parent is null)
                    return false;
                if (!this._parentTextFrame.Matches(parent))
                    return false;
            }
            if (this._index is not null && !this._index.Matches(cache.Index))
                return false;
            if (this._text is not null && !this._text.Matches(cache.Text))
                return false;
            if (this._start is not null && !this._start.Matches(cache.Start))
                return false;
            if (this._length is not null && !this._length.Matches(cache.Length))
                return false;
            if (this._boundLeft is not null && !this._boundLeft.Matches(cache.BoundLeft))
                return false;
            if (this._boundTop is not null && !this._boundTop.Matches(cache.BoundTop))
                return false;
            if (this._boundHeight is not null && !this._boundHeight.Matches(cache.BoundHeight))
                return false;
            if (this._boundWidth is not null && !this._boundWidth.Matches(cache.BoundWidth))
                return false;
            if (this._runFormat is not null)
            {
                ICachedRunFormat? c = cache.RunFormat;
                // A format filter with no cached format fails, for the same reason as the parent
                // checks above.
                if (c is null)
                    return false;
                if (!this._runFormat.Matches(c))
                    return false;
            }

            if (this._or is not null)
            {
                var anyMatched = false;
                foreach (CompiledRunWhere? child in this._or)
                {
                    if (child is not null && child.Matches(cache))
                    {
                        anyMatched = true;
                        break;
                    }
                }

                // This is where the $or branch fails. If no child matched, including the case of
                // an empty $or array, the run is rejected.
                if (!anyMatched)
                    return false;
            }

            if (this._and is not null)
            {
                foreach (CompiledRunWhere? child in this._and)
                {
                    if (child is not null && !child.Matches(cache))
                        return false;
                }
            }

            // $not is evaluated last. If its filter matches the run, the whole result becomes
            // false. For example, a $not holding only a Text filter excludes runs whose text
            // satisfies that filter.
            if (this._not is not null && this._not.Matches(cache))
                return false;

            // else return true since everything matched
            return true;
        }
    }
}
