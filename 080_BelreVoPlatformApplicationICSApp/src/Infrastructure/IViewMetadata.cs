/*
 * Metadata pairing a view model type with a view context; ViewGeneration supplies a shared default
 * context name.
 */
using System;

namespace BelreVo.Platform.Application.ICS.Application.Infrastructure
{
    public interface IViewMetadata
    {
        Type ViewModelType { get; }

        string ViewContext { get; }
    }

    public static class ViewGeneration
    {
        public const String DefaultContext = "ViewGeneration.DefaultContext";
    }
}
