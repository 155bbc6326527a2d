/*
 * Compiles a ShapeWhere query into a fixed tree of conditions and tests it against cached shape
 * data. From walks the query once. It wraps string conditions in CompiledStringPredicate and
 * compiles every parent, sub-object, child-collection and $or/$and/$not condition recursively with
 * the matching From. Matches tests one ICachedShape: every condition that is set must hold, while
 * a null condition is skipped. The MatchesIndex family answers separate questions about position,
 * for the shape itself or for its parent slide, master, custom layout or shape. Those methods use
 * only the parent condition and the $or/$and branches. No field changes after construction.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    /// <summary>
    /// Every field is readonly and is set only through the private constructor, which From calls. A
    /// null field therefore always means that the query left that condition out.
    /// </summary>
    public sealed class CompiledShapeWhere
    {
        /// <summary>
        /// These are conditions on the containing slide, master, custom layout or shape. Matches
        /// fails when one of them is set but the cached shape has no such parent, and the
        /// MatchesParent...Index methods test each one's position.
        /// </summary>
        private readonly CompiledSlideWhere _parentSlide;
        private readonly CompiledMasterWhere _parentMaster;
        private readonly CompiledCustomLayoutWhere _parentCustomLayout;
        private readonly CompiledShapeWhere _parentShape;
        /// <summary>
        /// Int, float and bool predicates are passed through from the query as they are. Only the
        /// string conditions are rewrapped, as CompiledStringPredicate, during From.
        /// </summary>
        private readonly IntPredicate _id;
        private readonly CompiledStringPredicate _name;
        private readonly FloatPredicate _height;
        private readonly FloatPredicate _width;
        private readonly FloatPredicate _top;
        private readonly FloatPredicate _left;
        private readonly FloatPredicate _rotation;
        private readonly IntPredicate _zOrderPosition;
        private readonly CompiledStringPredicate _alternativeText;
        private readonly BoolPredicate _visible;
        private readonly BoolPredicate _hasTextFrame;
        private readonly BoolPredicate _hasTable;
        private readonly BoolPredicate _hasChart;
        private readonly BoolPredicate _horizontalFlip;
        private readonly BoolPredicate _verticalFlip;
        private readonly BoolPredicate _lockAspectRatio;
        private readonly BoolPredicate _locked;
        private readonly CompiledStringPredicate _type;
        private readonly CompiledStringPredicate _autoShapeType;
        /// <summary>
        /// These are conditions on sub-objects. Each one requires the cached shape to have that
        /// part, so a null child cache fails, and requires the part itself to match its compiled
        /// condition.
        /// </summary>
        private readonly CompiledTableWhere _table;
        private readonly CompiledTextFrameWhere _textFrame;
        private readonly CompiledFillFormatWhere _fill;
        private readonly CompiledLineFormatWhere _border;
        private readonly CompiledShadowFormatWhere _shadow;
        private readonly CompiledGlowFormatWhere _glow;
        private readonly CompiledReflectionFormatWhere _reflection;
        private readonly CompiledSoftEdgeFormatWhere _softEdge;
        private readonly CompiledPlaceholderFormatWhere _placeholderFormat;
        private readonly CompiledConnectorFormatWhere _connectorFormat;
        private readonly CompiledChartWhere _chart;
        private readonly CompiledCalloutWhere _callout;
        private readonly CompiledTextEffectFormatWhere _textEffect;
        private readonly CompiledPictureFormatWhere _pictureFormat;
        /// <summary>
        /// These are conditions on collections. Each is satisfied when at least one non-null
        /// element of the cached collection passes both MatchesIndex at its position and Matches.
        /// </summary>
        private readonly CompiledTagWhere _tags;
        /// <summary>
        /// This is a condition of the same type applied to child shapes, so the tree can nest to
        /// any depth.
        /// </summary>
        private readonly CompiledShapeWhere _shapes;
        /// <summary>
        /// _or needs at least one non-null branch to pass, so an empty array always fails. _and
        /// needs every non-null branch to pass, so an empty array always passes. Null entries count
        /// for neither.
        /// </summary>
        private readonly CompiledShapeWhere[] _or;
        private readonly CompiledShapeWhere[] _and;
        /// <summary>
        /// The shape is rejected when this sub-tree matches. Only Matches reads it, and the index
        /// methods ignore it.
        /// </summary>
        private readonly CompiledShapeWhere _not;

        private CompiledShapeWhere(
            CompiledSlideWhere parentSlide,
            CompiledMasterWhere parentMaster,
            CompiledCustomLayoutWhere parentCustomLayout,
            CompiledShapeWhere parentShape,
            IntPredicate id,
            CompiledStringPredicate name,
            FloatPredicate height,
            FloatPredicate width,
            FloatPredicate top,
            FloatPredicate left,
            FloatPredicate rotation,
            IntPredicate zOrderPosition,
            CompiledStringPredicate alternativeText,
            BoolPredicate visible,
            BoolPredicate hasTextFrame,
            BoolPredicate hasTable,
            BoolPredicate hasChart,
            BoolPredicate horizontalFlip,
            BoolPredicate verticalFlip,
            BoolPredicate lockAspectRatio,
            BoolPredicate locked,
            CompiledStringPredicate type,
            CompiledStringPredicate autoShapeType,
            CompiledTableWhere table,
            CompiledTextFrameWhere textFrame,
            CompiledFillFormatWhere fill,
            CompiledLineFormatWhere border,
            CompiledShadowFormatWhere shadow,
            CompiledGlowFormatWhere glow,
            CompiledReflectionFormatWhere reflection,
            CompiledSoftEdgeFormatWhere softEdge,
            CompiledPlaceholderFormatWhere placeholderFormat,
            CompiledConnectorFormatWhere connectorFormat,
            CompiledChartWhere chart,
            CompiledCalloutWhere callout,
            CompiledTextEffectFormatWhere textEffect,
            CompiledPictureFormatWhere pictureFormat,
            CompiledTagWhere tags,
            CompiledShapeWhere shapes,
            CompiledShapeWhere[] or,
            CompiledShapeWhere[] and,
            CompiledShapeWhere not)
        {
            this._parentSlide = parentSlide;
            this._parentMaster = parentMaster;
            this._parentCustomLayout = parentCustomLayout;
            this._parentShape = parentShape;
            this._id = id;
            this._name = name;
            this._height = height;
            this._width = width;
            this._top = top;
            this._left = left;
            this._rotation = rotation;
            this._zOrderPosition = zOrderPosition;
            this._alternativeText = alternativeText;
            this._visible = visible;
            this._hasTextFrame = hasTextFrame;
            this._hasTable = hasTable;
            this._hasChart = hasChart;
            this._horizontalFlip = horizontalFlip;
            this._verticalFlip = verticalFlip;
            this._lockAspectRatio = lockAspectRatio;
            this._locked = locked;
            this._type = type;
            this._autoShapeType = autoShapeType;
            this._table = table;
            this._textFrame = textFrame;
            this._fill = fill;
            this._border = border;
            this._shadow = shadow;
            this._glow = glow;
            this._reflection = reflection;
            this._softEdge = softEdge;
            this._placeholderFormat = placeholderFormat;
            this._connectorFormat = connectorFormat;
            this._chart = chart;
            this._callout = callout;
            this._textEffect = textEffect;
            this._pictureFormat = pictureFormat;
            this._tags = tags;
            this._shapes = shapes;
            this._or = or;
            this._and = and;
            this._not = not;
        }

        /// <summary>
        /// A null query compiles to null, which every field here treats as "no condition".
        /// ParentShape, Shapes, Not and each $or/$and entry pass through this same method, so a
        /// null array entry stays null in the compiled array.
        /// </summary>
        public static CompiledShapeWhere From(ShapeWhere where)
        {
            if (where == null)
                return null;

            // The arguments must keep the constructor's parameter order, because several
            // neighbours share a type and a swap would still compile. Array.ConvertAll keeps
            // length and order, so the query's $or[2] stays at index 2.
            return new CompiledShapeWhere(
                CompiledSlideWhere.From(where.ParentSlide),
                CompiledMasterWhere.From(where.ParentMaster),
                CompiledCustomLayoutWhere.From(where.ParentCustomLayout),
                From(where.ParentShape),
                where.Id,
                where.Name is { } where_Name ? new CompiledStringPredicate(where_Name) : null,
                where.Height,
                where.Width,
                where.Top,
                where.Left,
                where.Rotation,
                where.ZOrderPosition,
                where.AlternativeText is { } where_AlternativeText ? new CompiledStringPredicate(where_AlternativeText) : null,
                where.Visible,
                where.HasTextFrame,
                where.HasTable,
                where.HasChart,
                where.HorizontalFlip,
                where.VerticalFlip,
                where.LockAspectRatio,
                where.Locked,
                where.Type is { } where_Type ? new CompiledStringPredicate(where_Type) : null,
                where.AutoShapeType is { } where_AutoShapeType ? new CompiledStringPredicate(where_AutoShapeType) : null,
                CompiledTableWhere.From(where.Table),
                CompiledTextFrameWhere.From(where.TextFrame),
                CompiledFillFormatWhere.From(where.Fill),
                CompiledLineFormatWhere.From(where.Border),
                CompiledShadowFormatWhere.From(where.Shadow),
                CompiledGlowFormatWhere.From(where.Glow),
                CompiledReflectionFormatWhere.From(where.Reflection),
                CompiledSoftEdgeFormatWhere.From(where.SoftEdge),
                CompiledPlaceholderFormatWhere.From(where.PlaceholderFormat),
                CompiledConnectorFormatWhere.From(where.ConnectorFormat),
                CompiledChartWhere.From(where.Chart),
                CompiledCalloutWhere.From(where.Callout),
                CompiledTextEffectFormatWhere.From(where.TextEffect),
                CompiledPictureFormatWhere.From(where.PictureFormat),
                CompiledTagWhere.From(where.Tags),
                From(where.Shapes),
                where.Or is ShapeWhere[] orWheres ? System.Array.ConvertAll(orWheres, w => From(w)) : null,
                where.And is ShapeWhere[] andWheres ? System.Array.ConvertAll(andWheres, w => From(w)) : null,
                From(where.Not));
        }

        /// <summary>
        /// No field of this class tests the index directly, so the result depends only on the
        /// $or/$and structure. It returns false only when some $or array reached has no non-null
        /// branch that returns true. For example, $or = [] gives false, while $or = [{}] gives true
        /// because the empty branch passes.
        /// </summary>
        public bool MatchesIndex(int index)
        {
            if (_or != null)
            {
                // The loop stops at the first branch that passes. A null branch neither passes nor
                // fails.
                var orMatches = false;
                foreach (var childNode in _or)
                {
                    if (childNode != null && childNode.MatchesIndex(index))
                    {
                        orMatches = true;
                        break;
                    }
                }
                if (!orMatches)
                    return false;
            }

            if (_and != null)
            {
                // Any non-null branch that fails is enough to reject. A null entry is skipped.
                foreach (var childNode in _and)
                {
                    if (childNode != null && !childNode.MatchesIndex(index))
                        return false;
                }
            }

            return true;
        }

        /// <summary>
        /// This tests only the position of the parent slide: the slide condition's own MatchesIndex
        /// runs first, and then the same test is carried through the $or and $and branches. For
        /// example, with no slide condition and $or = [{ParentSlide: X}, {}], the second branch has
        /// nothing to test and returns true. The call then returns true whatever X says about the
        /// index.
        /// </summary>
        public bool MatchesParentSlideIndex(int index)
        {
            if (_parentSlide != null && !_parentSlide.MatchesIndex(index))
                return false;

            if (_or != null)
            {
                var orMatches = false;
                foreach (var childNode in _or)
                {
                    if (childNode != null && childNode.MatchesParentSlideIndex(index))
                    {
                        orMatches = true;
                        break;
                    }
                }
                if (!orMatches)
                    return false;
            }

            if (_and != null)
            {
                foreach (var childNode in _and)
                {
                    if (childNode != null && !childNode.MatchesParentSlideIndex(index))
                        return false;
                }
            }

            return true;
        }

        /// <summary>
        /// This follows the same pattern as MatchesParentSlideIndex, applied to the master
        /// condition and recursing through $or and $and with this same method.
        /// </summary>
        public bool MatchesParentMasterIndex(int index)
        {
            if (_parentMaster != null && !_parentMaster.MatchesIndex(index))
                return false;

            if (_or != null)
            {
                var orMatches = false;
                foreach (var childNode in _or)
                {
                    if (childNode != null && childNode.MatchesParentMasterIndex(index))
                    {
                        orMatches = true;
                        break;
                    }
                }
                if (!orMatches)
                    return false;
            }

            if (_and != null)
            {
                foreach (var childNode in _and)
                {
                    if (childNode != null && !childNode.MatchesParentMasterIndex(index))
                        return false;
                }
            }

            return true;
        }

        /// <summary>
        /// This follows the same pattern again, applied to the custom layout condition.
        /// </summary>
        public bool MatchesParentCustomLayoutIndex(int index)
        {
            if (_parentCustomLayout != null && !_parentCustomLayout.MatchesIndex(index))
                return false;

            if (_or != null)
            {
                var orMatches = false;
                foreach (var childNode in _or)
                {
                    if (childNode != null && childNode.MatchesParentCustomLayoutIndex(index))
                    {
                        orMatches = true;
                        break;
                    }
                }
                if (!orMatches)
                    return false;
            }

            if (_and != null)
            {
                foreach (var childNode in _and)
                {
                    if (childNode != null && !childNode.MatchesParentCustomLayoutIndex(index))
                        return false;
                }
            }

            return true;
        }

        /// <summary>
        /// This follows the same pattern for the parent-shape condition. It calls that parent's
        /// MatchesIndex, which looks only at the parent's own $or/$and branches, not at the
        /// parent's parents.
        /// </summary>
        public bool MatchesParentShapeIndex(int index)
        {
            if (_parentShape != null && !_parentShape.MatchesIndex(index))
                return false;

            if (_or != null)
            {
                var orMatches = false;
                foreach (var childNode in _or)
                {
                    if (childNode != null && childNode.MatchesParentShapeIndex(index))
                    {
                        orMatches = true;
                        break;
                    }
                }
                if (!orMatches)
                    return false;
            }

            if (_and != null)
            {
                foreach (var childNode in _and)
                {
                    if (childNode != null && !childNode.MatchesParentShapeIndex(index))
                        return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Checks run in a fixed order: parents, scalar properties, sub-objects, child collections,
        /// then $or, $and and $not. The first check that fails returns false, so later checks,
        /// including the recursive ones into parents and children, do not run. A query with every
        /// field null matches any shape.
        /// </summary>
        public bool Matches(ICachedShape cache)
        {
            // A set parent condition does not skip a shape without that parent. The shape fails
            // outright.
            if (_parentSlide != null)
            {
                var parent = cache.ParentSlide;
                if (parent == null || !_parentSlide.Matches(parent))
                    return false;
            }

            if (_parentMaster != null)
            {
                var parent = cache.ParentMaster;
                if (parent == null || !_parentMaster.Matches(parent))
                    return false;
            }

            if (_parentCustomLayout != null)
            {
                var parent = cache.ParentCustomLayout;
                if (parent == null || !_parentCustomLayout.Matches(parent))
                    return false;
            }

            if (_parentShape != null)
            {
                var parent = cache.ParentShape;
                if (parent == null || !_parentShape.Matches(parent))
                    return false;
            }

            // Each scalar predicate gets the cached value directly. A null predicate leaves that
            // property unconstrained.
            if (_id != null && !_id.Matches(cache.Id))
                return false;

            if (_name != null && !_name.Matches(cache.Name))
                return false;

            if (_height != null && !_height.Matches(cache.Height))
                return false;

            if (_width != null && !_width.Matches(cache.Width))
                return false;

            if (_top != null && !_top.Matches(cache.Top))
                return false;

            if (_left != null && !_left.Matches(cache.Left))
                return false;

            if (_rotation != null && !_rotation.Matches(cache.Rotation))
                return false;

            if (_zOrderPosition != null && !_zOrderPosition.Matches(cache.ZOrderPosition))
                return false;

            if (_alternativeText != null && !_alternativeText.Matches(cache.AlternativeText))
                return false;

            if (_visible != null && !_visible.Matches(cache.Visible))
                return false;

            if (_hasTextFrame != null && !_hasTextFrame.Matches(cache.HasTextFrame))
                return false;

            if (_hasTable != null && !_hasTable.Matches(cache.HasTable))
                return false;

            if (_hasChart != null && !_hasChart.Matches(cache.HasChart))
                return false;

            if (_horizontalFlip != null && !_horizontalFlip.Matches(cache.HorizontalFlip))
                return false;

            if (_verticalFlip != null && !_verticalFlip.Matches(cache.VerticalFlip))
                return false;

            if (_lockAspectRatio != null && !_lockAspectRatio.Matches(cache.LockAspectRatio))
                return false;

            if (_locked != null && !_locked.Matches(cache.Locked))
                return false;

            // Enum values are compared by their ToString name, so the query states types as text.
            // A missing value reaches the string predicate as null.
            if (_type != null && !_type.Matches(cache.Type?.ToString()))
                return false;

            if (_autoShapeType != null && !_autoShapeType.Matches(cache.AutoShapeType?.ToString()))
                return false;

            // The child cache is read once into a local, so the null test and the match use the
            // same object.
            if (_table != null)
            {
                var childCache = cache.Table;
                if (childCache == null || !_table.Matches(childCache))
                    return false;
            }

            if (_textFrame != null)
            {
                var childCache = cache.TextFrame;
                if (childCache == null || !_textFrame.Matches(childCache))
                    return false;
            }

            if (_fill != null)
            {
                var childCache = cache.Fill;
                if (childCache == null || !_fill.Matches(childCache))
                    return false;
            }

            if (_border != null)
            {
                var childCache = cache.Border;
                if (childCache == null || !_border.Matches(childCache))
                    return false;
            }

            if (_shadow != null)
            {
                var childCache = cache.Shadow;
                if (childCache == null || !_shadow.Matches(childCache))
                    return false;
            }

            if (_glow != null)
            {
                var childCache = cache.Glow;
                if (childCache == null || !_glow.Matches(childCache))
                    return false;
            }

            if (_reflection != null)
            {
                var childCache = cache.Reflection;
                if (childCache == null || !_reflection.Matches(childCache))
                    return false;
            }

            if (_softEdge != null)
            {
                var childCache = cache.SoftEdge;
                if (childCache == null || !_softEdge.Matches(childCache))
                    return false;
            }

            if (_placeholderFormat != null)
            {
                var childCache = cache.PlaceholderFormat;
                if (childCache == null || !_placeholderFormat.Matches(childCache))
                    return false;
            }

            if (_connectorFormat != null)
            {
                var childCache = cache.ConnectorFormat;
                if (childCache == null || !_connectorFormat.Matches(childCache))
                    return false;
            }

            if (_chart != null)
            {
                var childCache = cache.Chart;
                if (childCache == null || !_chart.Matches(childCache))
                    return false;
            }

            if (_callout != null)
            {
                var childCache = cache.Callout;
                if (childCache == null || !_callout.Matches(childCache))
                    return false;
            }

            if (_textEffect != null)
            {
                var childCache = cache.TextEffect;
                if (childCache == null || !_textEffect.Matches(childCache))
                    return false;
            }

            if (_pictureFormat != null)
            {
                var childCache = cache.PictureFormat;
                if (childCache == null || !_pictureFormat.Matches(childCache))
                    return false;
            }

            // count tracks each element's position, nulls included, because it is incremented for
            // every element that does not end the loop. For example, with Tags = [t0, null, t2]
            // and only t2 matching, t2 is checked with MatchesIndex(2). A null or empty collection
            // fails.
            if (_tags != null)
            {
                var childCaches = cache.Tags;
                if (childCaches == null)
                    return false;
                var anyMatches = false;
                var count = 0;
                foreach (var childCache in childCaches)
                {
                    // The position test comes first, so Matches is not run on elements whose index
                    // is rejected.
                    if (childCache != null && _tags.MatchesIndex(count) && _tags.Matches(childCache))
                    {
                        anyMatches = true;
                        break;
                    }
                    count++;
                }
                if (!anyMatches)
                    return false;
            }

            // The same any-element rule applies to child shapes. Each child goes through the full
            // Matches, so nested conditions hold at every depth. For example, if _shapes carries
            // $or = [], MatchesIndex is false for every position and the shape fails even though
            // it has children.
            if (_shapes != null)
            {
                var childCaches = cache.Shapes;
                if (childCaches == null)
                    return false;
                var anyMatches = false;
                var count = 0;
                foreach (var childCache in childCaches)
                {
                    if (childCache != null && _shapes.MatchesIndex(count) && _shapes.Matches(childCache))
                    {
                        anyMatches = true;
                        break;
                    }
                    count++;
                }
                if (!anyMatches)
                    return false;
            }

            // The branches are tested against the same cached shape, not against its children. An
            // empty $or array rejects every shape here.
            if (_or != null)
            {
                var orMatches = false;
                foreach (var childNode in _or)
                {
                    if (childNode != null && childNode.Matches(cache))
                    {
                        orMatches = true;
                        break;
                    }
                }
                if (!orMatches)
                    return false;
            }

            // Every non-null branch must also match the same shape. This adds conditions to the
            // ones tested above and does not replace them.
            if (_and != null)
            {
                foreach (var childNode in _and)
                {
                    if (childNode != null && !childNode.Matches(cache))
                        return false;
                }
            }

            // This runs last, after every positive condition has passed. A shape that satisfies
            // the $not sub-tree is rejected.
            if (_not != null && _not.Matches(cache))
                return false;

            return true;
        }
    }
}
