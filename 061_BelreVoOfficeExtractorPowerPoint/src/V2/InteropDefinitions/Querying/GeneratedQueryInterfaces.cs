/*
 * Defines query filters that are read from JSON for text frames, text style levels and text
 * styles, each paired with a compiled form that tests cached objects against it. On each filter
 * node a null property imposes no constraint. The $or, $and and $not keys nest further nodes of
 * the same type, and unrecognized keys are kept in UnknownProperties. GetChildren lists the nested
 * nodes under path-like labels so a caller can walk the tree. The static From method turns a node
 * into its Compiled counterpart, recursing into nested filters, and the compiled object's Matches,
 * MatchesIndex and MatchesParentShapeIndex methods report whether a cached value or a collection
 * position passes.
 */
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying {
    /// <summary>
    /// Filter for a text frame, read from JSON. Text, HasText, Length and LanguageID are leaf
    /// predicates, while the other properties nest further filter nodes.
    /// </summary>
    public class TextFrameWhere : IQueryNode {
        public ShapeWhere ParentShape { get; set; }
        /// <summary>
        /// When compiled, Text and LanguageID are wrapped in CompiledStringPredicate, while HasText
        /// and Length are stored as the same predicate instances.
        /// </summary>
        public BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.StringPredicate Text { get; set; }
        public BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.BoolPredicate HasText { get; set; }
        public BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.IntPredicate Length { get; set; }
        public BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.StringPredicate LanguageID { get; set; }
        public TextFrameFormatWhere TextFrameFormat { get; set; }
        public ParagraphFormatWhere DefaultParagraphFormat { get; set; }
        public RunFormatWhere DefaultRunFormat { get; set; }
        /// <summary>
        /// Applied to the frame's paragraph collection: in the compiled form the frame passes when
        /// at least one paragraph satisfies this filter.
        /// </summary>
        public ParagraphWhere Paragraphs { get; set; }

        /// <summary>
        /// Alternatives: at least one non-null entry must match, so an empty array or one holding
        /// only nulls can never be satisfied.
        /// </summary>
        [JsonProperty("$or")]
        public TextFrameWhere[] Or { get; set; }
        /// <summary>
        /// Every non-null entry must match; null entries are ignored, and an empty array accepts.
        /// </summary>
        [JsonProperty("$and")]
        public TextFrameWhere[] And { get; set; }
        /// <summary>
        /// A single sub-filter that must fail for the node to match.
        /// </summary>
        [JsonProperty("$not")]
        public TextFrameWhere Not { get; set; }
        /// <summary>
        /// Json.NET places each JSON key that has no matching property here instead of discarding
        /// it.
        /// </summary>
        [JsonExtensionData]
        public Dictionary<string, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// Yields only nested filter nodes and never the leaf predicates. Null array entries are
        /// skipped, but the labels keep their original positions, so for $or = [a, null, b] the
        /// labels are $or[0] and $or[2].
        /// </summary>
        IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren() {
            if (ParentShape != null) { yield return ("parentShape", ParentShape); }
            if (TextFrameFormat != null) { yield return ("textFrameFormat", TextFrameFormat); }
            if (DefaultParagraphFormat != null) { yield return ("defaultParagraphFormat", DefaultParagraphFormat); }
            if (DefaultRunFormat != null) { yield return ("defaultRunFormat", DefaultRunFormat); }
            if (Paragraphs != null) { yield return ("paragraphs", Paragraphs); }
            if (Or != null) { for (var i = 0; i < Or.Length; i++) { if (Or[i] != null) { yield return ($"$or[{i}]", Or[i]); } } }
            if (And != null) { for (var i = 0; i < And.Length; i++) { if (And[i] != null) { yield return ($"$and[{i}]", And[i]); } } }
            if (Not != null) { yield return ("$not", Not); }
        }
    }

    /// <summary>
    /// Immutable evaluator built from a TextFrameWhere. A null field means the constraint was
    /// absent from the query and is skipped during matching.
    /// </summary>
    public sealed class CompiledTextFrameWhere {
        private readonly CompiledShapeWhere _parentShape;
        private readonly BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.CompiledStringPredicate _text;
        private readonly BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.BoolPredicate _hasText;
        private readonly BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.IntPredicate _length;
        private readonly BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.CompiledStringPredicate _languageID;
        private readonly CompiledTextFrameFormatWhere _textFrameFormat;
        private readonly CompiledParagraphFormatWhere _defaultParagraphFormat;
        private readonly CompiledRunFormatWhere _defaultRunFormat;
        private readonly CompiledParagraphWhere _paragraphs;
        /// <summary>
        /// These arrays can hold null elements, because From(null) returns null, and every match
        /// loop below skips them.
        /// </summary>
        private readonly CompiledTextFrameWhere[] _or;
        private readonly CompiledTextFrameWhere[] _and;
        private readonly CompiledTextFrameWhere _not;

        /// <summary>
        /// Private: instances are created only through From.
        /// </summary>
        private CompiledTextFrameWhere(
            CompiledShapeWhere parentShape,
            BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.CompiledStringPredicate text,
            BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.BoolPredicate hasText,
            BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.IntPredicate length,
            BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.CompiledStringPredicate languageID,
            CompiledTextFrameFormatWhere textFrameFormat,
            CompiledParagraphFormatWhere defaultParagraphFormat,
            CompiledRunFormatWhere defaultRunFormat,
            CompiledParagraphWhere paragraphs,
            CompiledTextFrameWhere[] or,
            CompiledTextFrameWhere[] and,
            CompiledTextFrameWhere not) {
            _parentShape = parentShape;
            _text = text;
            _hasText = hasText;
            _length = length;
            _languageID = languageID;
            _textFrameFormat = textFrameFormat;
            _defaultParagraphFormat = defaultParagraphFormat;
            _defaultRunFormat = defaultRunFormat;
            _paragraphs = paragraphs;
            _or = or;
            _and = and;
            _not = not;
        }

        /// <summary>
        /// Returns null for a null node, so optional child filters can be passed straight through.
        /// Nested filters are compiled depth-first. An $or or $and array keeps its length, and a
        /// null entry stays a null element.
        /// </summary>
        public static CompiledTextFrameWhere From(TextFrameWhere where) {
            if (where == null) {
                return null;
            }

            var compiledParentShape = CompiledShapeWhere.From(where.ParentShape);
            var compiledText = where.Text != null ? new BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.CompiledStringPredicate(where.Text) : null;
            // Bool and int predicates are not compiled and are stored exactly as received.
            var hasText = where.HasText;
            var length = where.Length;
            var compiledLanguageID = where.LanguageID != null ? new BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.CompiledStringPredicate(where.LanguageID) : null;
            var compiledTextFrameFormat = CompiledTextFrameFormatWhere.From(where.TextFrameFormat);
            var compiledDefaultParagraphFormat = CompiledParagraphFormatWhere.From(where.DefaultParagraphFormat);
            var compiledDefaultRunFormat = CompiledRunFormatWhere.From(where.DefaultRunFormat);
            var compiledParagraphs = CompiledParagraphWhere.From(where.Paragraphs);
            var compiledOr = where.Or != null ? Array.ConvertAll(where.Or, (TextFrameWhere w) => From(w)) : null;
            var compiledAnd = where.And != null ? Array.ConvertAll(where.And, (TextFrameWhere w) => From(w)) : null;
            var compiledNot = From(where.Not);

            return new CompiledTextFrameWhere(
                compiledParentShape,
                compiledText,
                hasText,
                length,
                compiledLanguageID,
                compiledTextFrameFormat,
                compiledDefaultParagraphFormat,
                compiledDefaultRunFormat,
                compiledParagraphs,
                compiledOr,
                compiledAnd,
                compiledNot);
        }

        /// <summary>
        /// Decides whether a frame at a given collection position may match, before its contents
        /// are examined. Only the $or and $and branches take part, each tested recursively at the
        /// same index. If $or is empty or holds only nulls, matchesAnyOr stays false and every
        /// index is rejected, while an empty $and accepts.
        /// </summary>
        public bool MatchesIndex(int index) {
            if (_or != null) {
                var matchesAnyOr = false;
                foreach (var orWhere in _or) {
                    if (orWhere != null && orWhere.MatchesIndex(index)) {
                        matchesAnyOr = true;
                        break;
                    }
                }
                if (!matchesAnyOr) {
                    return false;
                }
            }

            if (_and != null) {
                foreach (var andWhere in _and) {
                    if (andWhere != null && !andWhere.MatchesIndex(index)) {
                        return false;
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// The same position test, applied to the parent shape's index. The parentShape filter's
        /// own MatchesIndex must accept the index. Then at least one $or branch and every $and
        /// branch must accept it through this same method.
        /// </summary>
        public bool MatchesParentShapeIndex(int index) {
            if (_parentShape != null && !_parentShape.MatchesIndex(index)) {
                return false;
            }
            if (_or != null) {
                var matchesAnyOr = false;
                foreach (var orWhere in _or) {
                    if (orWhere != null && orWhere.MatchesParentShapeIndex(index)) {
                        matchesAnyOr = true;
                        break;
                    }
                }
                if (!matchesAnyOr) {
                    return false;
                }
            }
            if (_and != null) {
                foreach (var andWhere in _and) {
                    if (andWhere != null && !andWhere.MatchesParentShapeIndex(index)) {
                        return false;
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Checks each constraint in declaration order and returns false at the first one that
        /// fails. A nested filter requires a non-null cached value: if the query names parentShape
        /// but the cache has no parent shape, the frame fails instead of the constraint being
        /// skipped.
        /// </summary>
        public bool Matches(ICachedTextFrame cache) {
            if (_parentShape != null) {
                var cachedParentShapeValue = cache.ParentShape;
                if (cachedParentShapeValue == null) {
                    return false;
                }
                if (!_parentShape.Matches(cachedParentShapeValue)) {
                    return false;
                }
            }
            if (_text != null && !_text.Matches(cache.Text)) {
                return false;
            }
            if (_hasText != null && !_hasText.Matches(cache.HasText)) {
                return false;
            }
            if (_length != null && !_length.Matches(cache.Length)) {
                return false;
            }
            if (_languageID != null && !_languageID.Matches(cache.LanguageID)) {
                return false;
            }
            if (_textFrameFormat != null) {
                var cachedTextFrameFormatValue = cache.TextFrameFormat;
                if (cachedTextFrameFormatValue == null) {
                    return false;
                }
                if (!_textFrameFormat.Matches(cachedTextFrameFormatValue)) {
                    return false;
                }
            }
            if (_defaultParagraphFormat != null) {
                var cachedDefaultParagraphFormatValue = cache.DefaultParagraphFormat;
                if (cachedDefaultParagraphFormatValue == null) {
                    return false;
                }
                if (!_defaultParagraphFormat.Matches(cachedDefaultParagraphFormatValue)) {
                    return false;
                }
            }
            if (_defaultRunFormat != null) {
                var cachedDefaultRunFormatValue = cache.DefaultRunFormat;
                if (cachedDefaultRunFormatValue == null) {
                    return false;
                }
                if (!_defaultRunFormat.Matches(cachedDefaultRunFormatValue)) {
                    return false;
                }
            }
            // Existential test over the paragraphs: the frame passes if any single paragraph
            // satisfies both the position check and the content check. A null collection fails the
            // frame.
            if (_paragraphs != null) {
                var cachedParagraphs = cache.Paragraphs;
                if (cachedParagraphs == null) {
                    return false;
                }
                var matchesAnyParagraphs = false;
                // The index counts every element, including null ones, so it follows the
                // collection's real positions. For [null, p1, p2], p1 is tested at index 1 and p2
                // at index 2.
                var paragraphsIndex = 0;
                foreach (var element in cachedParagraphs) {
                    // MatchesIndex is evaluated first, so a paragraph whose position is rejected
                    // is never passed to the deeper Matches.
                    if (element != null && _paragraphs.MatchesIndex(paragraphsIndex) && _paragraphs.Matches(element)) {
                        matchesAnyParagraphs = true;
                        break;
                    }
                    paragraphsIndex++;
                }
                if (!matchesAnyParagraphs) {
                    return false;
                }
            }

            // The logical branches are tested against the same cache object as this node, and only
            // after all field constraints have passed.
            if (_or != null) {
                var matchesAnyOr = false;
                foreach (var orWhere in _or) {
                    if (orWhere != null && orWhere.Matches(cache)) {
                        matchesAnyOr = true;
                        break;
                    }
                }
                if (!matchesAnyOr) {
                    return false;
                }
            }

            if (_and != null) {
                foreach (var andWhere in _and) {
                    if (andWhere != null && !andWhere.Matches(cache)) {
                        return false;
                    }
                }
            }

            // A node with a text predicate and a $not sub-filter accepts a frame only when the
            // text predicate passes and the sub-filter does not.
            if (_not != null && _not.Matches(cache)) {
                return false;
            }

            return true;
        }
    }
    /// <summary>
    /// Filter for one level of a text style, with the same optional-property and logical-operator
    /// conventions as the text frame filter.
    /// </summary>
    public class TextStyleLevelWhere : IQueryNode {
        /// <summary>
        /// Leaf predicate with two uses: the compiled Matches tests it against the cached level,
        /// and the compiled MatchesIndex tests it against the collection position.
        /// </summary>
        public BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.IntPredicate Level { get; set; }
        public ParagraphFormatWhere ParagraphFormat { get; set; }
        public FontWhere Font { get; set; }

        [JsonProperty("$or")]
        public TextStyleLevelWhere[] Or { get; set; }
        [JsonProperty("$and")]
        public TextStyleLevelWhere[] And { get; set; }
        [JsonProperty("$not")]
        public TextStyleLevelWhere Not { get; set; }
        [JsonExtensionData]
        public Dictionary<string, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// Level is not yielded because it is a predicate rather than a nested node.
        /// </summary>
        IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren() {
            if (ParagraphFormat != null) { yield return ("paragraphFormat", ParagraphFormat); }
            if (Font != null) { yield return ("font", Font); }
            if (Or != null) { for (var i = 0; i < Or.Length; i++) { if (Or[i] != null) { yield return ($"$or[{i}]", Or[i]); } } }
            if (And != null) { for (var i = 0; i < And.Length; i++) { if (And[i] != null) { yield return ($"$and[{i}]", And[i]); } } }
            if (Not != null) { yield return ("$not", Not); }
        }
    }

    /// <summary>
    /// Evaluator compiled from a TextStyleLevelWhere. The Level predicate is kept uncompiled, and
    /// null fields impose no constraint.
    /// </summary>
    public sealed class CompiledTextStyleLevelWhere {
        private readonly BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.IntPredicate _level;
        private readonly CompiledParagraphFormatWhere _paragraphFormat;
        private readonly CompiledFontWhere _font;
        private readonly CompiledTextStyleLevelWhere[] _or;
        private readonly CompiledTextStyleLevelWhere[] _and;
        private readonly CompiledTextStyleLevelWhere _not;

        private CompiledTextStyleLevelWhere(
            BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.IntPredicate level,
            CompiledParagraphFormatWhere paragraphFormat,
            CompiledFontWhere font,
            CompiledTextStyleLevelWhere[] or,
            CompiledTextStyleLevelWhere[] and,
            CompiledTextStyleLevelWhere not) {
            _level = level;
            _paragraphFormat = paragraphFormat;
            _font = font;
            _or = or;
            _and = and;
            _not = not;
        }

        /// <summary>
        /// Returns null for null input. The paragraph format, font and logical branches are
        /// compiled recursively, and null array entries stay null.
        /// </summary>
        public static CompiledTextStyleLevelWhere From(TextStyleLevelWhere where) {
            if (where == null) {
                return null;
            }

            var level = where.Level;
            var compiledParagraphFormat = CompiledParagraphFormatWhere.From(where.ParagraphFormat);
            var compiledFont = CompiledFontWhere.From(where.Font);
            var compiledOr = where.Or != null ? Array.ConvertAll(where.Or, (TextStyleLevelWhere w) => From(w)) : null;
            var compiledAnd = where.And != null ? Array.ConvertAll(where.And, (TextStyleLevelWhere w) => From(w)) : null;
            var compiledNot = From(where.Not);

            return new CompiledTextStyleLevelWhere(
                level,
                compiledParagraphFormat,
                compiledFont,
                compiledOr,
                compiledAnd,
                compiledNot);
        }

        /// <summary>
        /// Here the level predicate constrains the position itself: if Level accepts only 2, only
        /// the element at index 2 gets past this first check. $or and $and are then applied the
        /// same way as in the frame filter's MatchesIndex.
        /// </summary>
        public bool MatchesIndex(int index) {
            if (_level != null && !_level.Matches(index)) {
                return false;
            }
            if (_or != null) {
                var matchesAnyOr = false;
                foreach (var orWhere in _or) {
                    if (orWhere != null && orWhere.MatchesIndex(index)) {
                        matchesAnyOr = true;
                        break;
                    }
                }
                if (!matchesAnyOr) {
                    return false;
                }
            }

            if (_and != null) {
                foreach (var andWhere in _and) {
                    if (andWhere != null && !andWhere.MatchesIndex(index)) {
                        return false;
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Level is compared with the cached Level value rather than with a position. The
        /// paragraphFormat and font filters each require a non-null cached value.
        /// </summary>
        public bool Matches(ICachedTextStyleLevel cache) {
            if (_level != null && !_level.Matches(cache.Level)) {
                return false;
            }
            if (_paragraphFormat != null) {
                var cachedParagraphFormatValue = cache.ParagraphFormat;
                if (cachedParagraphFormatValue == null) {
                    return false;
                }
                if (!_paragraphFormat.Matches(cachedParagraphFormatValue)) {
                    return false;
                }
            }
            if (_font != null) {
                var cachedFontValue = cache.Font;
                if (cachedFontValue == null) {
                    return false;
                }
                if (!_font.Matches(cachedFontValue)) {
                    return false;
                }
            }

            if (_or != null) {
                var matchesAnyOr = false;
                foreach (var orWhere in _or) {
                    if (orWhere != null && orWhere.Matches(cache)) {
                        matchesAnyOr = true;
                        break;
                    }
                }
                if (!matchesAnyOr) {
                    return false;
                }
            }

            if (_and != null) {
                foreach (var andWhere in _and) {
                    if (andWhere != null && !andWhere.Matches(cache)) {
                        return false;
                    }
                }
            }

            // Negation is checked last, only after every positive constraint and logical branch
            // has passed.
            if (_not != null && _not.Matches(cache)) {
                return false;
            }

            return true;
        }
    }
    /// <summary>
    /// Filter over a set of styles with separate title, body and default entries, each checked by
    /// its own TextStyleWhere.
    /// </summary>
    public class TextStylesWhere : IQueryNode {
        public TextStyleWhere Title { get; set; }
        public TextStyleWhere Body { get; set; }
        public TextStyleWhere Default { get; set; }

        [JsonProperty("$or")]
        public TextStylesWhere[] Or { get; set; }
        [JsonProperty("$and")]
        public TextStylesWhere[] And { get; set; }
        [JsonProperty("$not")]
        public TextStylesWhere Not { get; set; }
        [JsonExtensionData]
        public Dictionary<string, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// Yields title, body and default in that order, then the logical branches under indexed
        /// labels, then $not.
        /// </summary>
        IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren() {
            if (Title != null) { yield return ("title", Title); }
            if (Body != null) { yield return ("body", Body); }
            if (Default != null) { yield return ("default", Default); }
            if (Or != null) { for (var i = 0; i < Or.Length; i++) { if (Or[i] != null) { yield return ($"$or[{i}]", Or[i]); } } }
            if (And != null) { for (var i = 0; i < And.Length; i++) { if (And[i] != null) { yield return ($"$and[{i}]", And[i]); } } }
            if (Not != null) { yield return ("$not", Not); }
        }
    }

    /// <summary>
    /// Compiled evaluator for a TextStylesWhere. A null style field means that style is not
    /// checked.
    /// </summary>
    public sealed class CompiledTextStylesWhere {
        private readonly CompiledTextStyleWhere _title;
        private readonly CompiledTextStyleWhere _body;
        private readonly CompiledTextStyleWhere _default;
        private readonly CompiledTextStylesWhere[] _or;
        private readonly CompiledTextStylesWhere[] _and;
        private readonly CompiledTextStylesWhere _not;

        private CompiledTextStylesWhere(
            CompiledTextStyleWhere title,
            CompiledTextStyleWhere body,
            CompiledTextStyleWhere @default,
            CompiledTextStylesWhere[] or,
            CompiledTextStylesWhere[] and,
            CompiledTextStylesWhere not) {
            _title = title;
            _body = body;
            _default = @default;
            _or = or;
            _and = and;
            _not = not;
        }

        /// <summary>
        /// Compiles each of the three style filters independently. Any of them comes back null when
        /// it is absent from the query.
        /// </summary>
        public static CompiledTextStylesWhere From(TextStylesWhere where) {
            if (where == null) {
                return null;
            }

            var compiledTitle = CompiledTextStyleWhere.From(where.Title);
            var compiledBody = CompiledTextStyleWhere.From(where.Body);
            var compiledDefault = CompiledTextStyleWhere.From(where.Default);
            var compiledOr = where.Or != null ? Array.ConvertAll(where.Or, (TextStylesWhere w) => From(w)) : null;
            var compiledAnd = where.And != null ? Array.ConvertAll(where.And, (TextStylesWhere w) => From(w)) : null;
            var compiledNot = From(where.Not);

            return new CompiledTextStylesWhere(
                compiledTitle,
                compiledBody,
                compiledDefault,
                compiledOr,
                compiledAnd,
                compiledNot);
        }

        /// <summary>
        /// No field of this node is tied to position, so the result depends only on $or and $and.
        /// The empty-$or rule applies: an empty $or rejects every index.
        /// </summary>
        public bool MatchesIndex(int index) {
            if (_or != null) {
                var matchesAnyOr = false;
                foreach (var orWhere in _or) {
                    if (orWhere != null && orWhere.MatchesIndex(index)) {
                        matchesAnyOr = true;
                        break;
                    }
                }
                if (!matchesAnyOr) {
                    return false;
                }
            }

            if (_and != null) {
                foreach (var andWhere in _and) {
                    if (andWhere != null && !andWhere.MatchesIndex(index)) {
                        return false;
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Each named style in the query must exist on the cache and must match. A query that sets
        /// only body ignores the cached title and default entirely.
        /// </summary>
        public bool Matches(ICachedTextStyles cache) {
            if (_title != null) {
                var cachedTitleValue = cache.Title;
                if (cachedTitleValue == null) {
                    return false;
                }
                if (!_title.Matches(cachedTitleValue)) {
                    return false;
                }
            }
            if (_body != null) {
                var cachedBodyValue = cache.Body;
                if (cachedBodyValue == null) {
                    return false;
                }
                if (!_body.Matches(cachedBodyValue)) {
                    return false;
                }
            }
            if (_default != null) {
                var cachedDefaultValue = cache.Default;
                if (cachedDefaultValue == null) {
                    return false;
                }
                if (!_default.Matches(cachedDefaultValue)) {
                    return false;
                }
            }

            if (_or != null) {
                var matchesAnyOr = false;
                foreach (var orWhere in _or) {
                    if (orWhere != null && orWhere.Matches(cache)) {
                        matchesAnyOr = true;
                        break;
                    }
                }
                if (!matchesAnyOr) {
                    return false;
                }
            }

            if (_and != null) {
                foreach (var andWhere in _and) {
                    if (andWhere != null && !andWhere.Matches(cache)) {
                        return false;
                    }
                }
            }

            if (_not != null && _not.Matches(cache)) {
                return false;
            }

            return true;
        }
    }
    /// <summary>
    /// Filter for a single text style. It holds one TextStyleLevelWhere under Levels for the
    /// style's levels, plus the usual logical operators.
    /// </summary>
    public class TextStyleWhere : IQueryNode {
        public TextStyleLevelWhere Levels { get; set; }

        [JsonProperty("$or")]
        public TextStyleWhere[] Or { get; set; }
        [JsonProperty("$and")]
        public TextStyleWhere[] And { get; set; }
        [JsonProperty("$not")]
        public TextStyleWhere Not { get; set; }
        [JsonExtensionData]
        public Dictionary<string, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// Levels comes first, then the $or and $and entries under their original indices, then
        /// $not.
        /// </summary>
        IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren() {
            if (Levels != null) { yield return ("levels", Levels); }
            if (Or != null) { for (var i = 0; i < Or.Length; i++) { if (Or[i] != null) { yield return ($"$or[{i}]", Or[i]); } } }
            if (And != null) { for (var i = 0; i < And.Length; i++) { if (And[i] != null) { yield return ($"$and[{i}]", And[i]); } } }
            if (Not != null) { yield return ("$not", Not); }
        }
    }
}
