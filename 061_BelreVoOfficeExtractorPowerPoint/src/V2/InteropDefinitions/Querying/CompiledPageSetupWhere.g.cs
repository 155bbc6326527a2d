using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
/// <summary>
/// A precompiled query which describes constraints on the document's page setup.
/// </summary>
public sealed class CompiledPageSetupWhere
{
    private readonly IntPredicate? _firstSlideNumber;
    private readonly FloatPredicate? _slideWidth;
    private readonly FloatPredicate? _slideHeight;
    private readonly CompiledStringPredicate? _slideSize;
    private readonly CompiledStringPredicate? _slideOrientation;
    private readonly CompiledStringPredicate? _notesOrientation;
    private readonly CompiledPageSetupWhere[]? _or;
    private readonly CompiledPageSetupWhere[]? _and;
    private readonly CompiledPageSetupWhere? _not;

    private CompiledPageSetupWhere(IntPredicate? firstSlideNumber, FloatPredicate? slideWidth, FloatPredicate? slideHeight, CompiledStringPredicate? slideSize, CompiledStringPredicate? slideOrientation, CompiledStringPredicate? notesOrientation, CompiledPageSetupWhere[]? or, CompiledPageSetupWhere[]? and, CompiledPageSetupWhere? not)
    {
        _firstSlideNumber = firstSlideNumber;
        _slideWidth = slideWidth;
        _slideHeight = slideHeight;
        _slideSize = slideSize;
        _slideOrientation = slideOrientation;
        _notesOrientation = notesOrientation;
        _or = or;
        _and = and;
        _not = not;
    }

    /// <summary>
    /// Compiles a where clause from a given query where.
    /// </summary>
    /// <param name="where">The query where to compile from.</param>
    /// <returns>A compiled object representing the given where.</returns>
    [return: System.Diagnostics.CodeAnalysis.NotNullIfNotNull("where")]
    public static CompiledPageSetupWhere? From(PageSetupWhere? where)
    {
        if (where is null)
        {
            return null;
        }

        return new CompiledPageSetupWhere(
                    where.FirstSlideNumber,
                    where.SlideWidth,
                    where.SlideHeight,
                    where.SlideSize is null ? null : new CompiledStringPredicate(where.SlideSize),
                    where.SlideOrientation is null ? null : new CompiledStringPredicate(where.SlideOrientation),
                    where.NotesOrientation is null ? null : new CompiledStringPredicate(where.NotesOrientation),
                    where.Or is null ? null : System.Array.ConvertAll(where.Or, static w => From(w)),
                    where.And is null ? null : System.Array.ConvertAll(where.And, static w => From(w)),
                    From(where.Not));
    }

    /// <summary>
    /// Attempts to match the given page setup index.
    /// </summary>
    /// <param name="index">The page setup index.</param>
    /// <returns><c>True</c> if the index matches, otherwise <c>False</c>.</returns>
    public bool MatchesIndex(int index)
    {
        if (_or is not null)
        {
            bool matchedOr = false;
            foreach (CompiledPageSetupWhere item in _or)
            {
                if (item is not null && item.MatchesIndex(index))
                {
                    matchedOr = true;
                    break;
                }
            }

            if (!matchedOr)
            {
                return false;
            }
        }

        if (_and is not null)
        {
            foreach (CompiledPageSetupWhere item in _and)
            {
                if (item is not null && !item.MatchesIndex(index))
                {
                    return false;
                }
            }
        }

        return true;
    }

    /// <summary>
    /// Attempts to match the given instance.
    /// </summary>
    /// <param name="cache">The instance to match.</param>
    /// <returns><c>True</c> if this instance matches the given cache, otherwise <c>False</c>.</returns>
    public bool Matches(ICachedPageSetup cache)
    {
        if (_firstSlideNumber is not null)
        {
            if (!_firstSlideNumber.Matches(cache.FirstSlideNumber))
            {
                return false;
            }
        }

        if (_slideWidth is not null)
        {
            if (!_slideWidth.Matches(cache.SlideWidth))
            {
                return false;
            }
        }

        if (_slideHeight is not null)
        {
            if (!_slideHeight.Matches(cache.SlideHeight))
            {
                return false;
            }
        }

        if (_slideSize is not null)
        {
            if (!_slideSize.Matches(cache.SlideSize is null ? null : cache.SlideSize.GetValueOrDefault().ToString()))
            {
                return false;
            }
        }

        if (_slideOrientation is not null)
        {
            if (!_slideOrientation.Matches(cache.SlideOrientation is null ? null : cache.SlideOrientation.GetValueOrDefault().ToString()))
            {
                return false;
            }
        }

        if (_notesOrientation is not null)
        {
            if (!_notesOrientation.Matches(cache.NotesOrientation is null ? null : cache.NotesOrientation.GetValueOrDefault().ToString()))
            {
                return false;
            }
        }

        if (_or is not null)
        {
            bool matchedOr = false;
            foreach (CompiledPageSetupWhere item in _or)
            {
                if (item is not null && item.Matches(cache))
                {
                    matchedOr = true;
                    break;
                }
            }

            if (!matchedOr)
            {
                return false;
            }
        }

        if (_and is not null)
        {
            foreach (CompiledPageSetupWhere item in _and)
            {
                if (item is not null && !item.Matches(cache))
                {
                    return false;
                }
            }
        }

        if (_not is not null && _not.Matches(cache))
        {
            return false;
        }

        return true;
    }
}
