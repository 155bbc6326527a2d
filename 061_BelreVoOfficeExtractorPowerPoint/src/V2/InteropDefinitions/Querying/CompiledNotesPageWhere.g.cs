using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
/// <summary>
/// A precompiled query which describes constraints on a notes page.
/// </summary>
public sealed class CompiledNotesPageWhere
{
    private readonly CompiledShapeWhere? _shapes;
    private readonly CompiledNotesPageWhere[]? _or;
    private readonly CompiledNotesPageWhere[]? _and;
    private readonly CompiledNotesPageWhere? _not;

    private CompiledNotesPageWhere(CompiledShapeWhere? shapes, CompiledNotesPageWhere[]? or, CompiledNotesPageWhere[]? and, CompiledNotesPageWhere? not)
    {
        _shapes = shapes;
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
    public static CompiledNotesPageWhere? From(NotesPageWhere? where)
    {
        if (where is null)
        {
            return null;
        }

        return new CompiledNotesPageWhere(
                    CompiledShapeWhere.From(where.Shapes),
                    where.Or is null ? null : System.Array.ConvertAll(where.Or, static w => From(w)),
                    where.And is null ? null : System.Array.ConvertAll(where.And, static w => From(w)),
                    From(where.Not));
    }

    /// <summary>
    /// Attempts to match the given notes page index.
    /// </summary>
    /// <param name="index">The notes page index.</param>
    /// <returns><c>True</c> if the index matches, otherwise <c>False</c>.</returns>
    public bool MatchesIndex(int index)
    {
        if (_or is not null)
        {
            bool matchedOr = false;
            foreach (CompiledNotesPageWhere item in _or)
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
            foreach (CompiledNotesPageWhere item in _and)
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
    public bool Matches(ICachedNotesPage cache)
    {
        if (_shapes is not null)
        {
            IReadOnlyList<ICachedShape>? list = cache.Shapes;
            if (list is null)
            {
                return false;
            }

            bool matchedShapes = false;
            int index = 0;
            foreach (ICachedShape item in list)
            {
                if (item is not null)
                {
                    if (_shapes.MatchesIndex(index))
                    {
                        if (_shapes.Matches(item))
                        {
                            matchedShapes = true;
                            break;
                        }
                    }
                }

                ++index;
            }

            if (!matchedShapes)
            {
                return false;
            }
        }

        if (_or is not null)
        {
            bool matchedOr = false;
            foreach (CompiledNotesPageWhere item in _or)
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
            foreach (CompiledNotesPageWhere item in _and)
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
