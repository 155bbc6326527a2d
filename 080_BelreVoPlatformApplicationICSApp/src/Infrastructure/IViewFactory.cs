/*
 * Creates views for view models in a given context, and lists the view model types it supports.
 */
using System;
using System.Collections.Generic;
using System.Windows.Media;

namespace BelreVo.Platform.Application.ICS.Application.Infrastructure
{
    public interface IViewFactory
    {
        IEnumerable<Type> ViewModelTypes { get; }

        Visual CreateView(object viewModel, string context);
    }
}
