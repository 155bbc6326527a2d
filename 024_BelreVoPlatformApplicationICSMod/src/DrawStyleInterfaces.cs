/*
 * Declares three draw-style contracts. A data-mode strategy returns an IcsDrawStyle from an
 * IDrawStyleManager. An equatable category describes y dimensions, type, a set of roles with
 * several named roles, and a set of compatible DrawStyle values. A state action is entered with a
 * manager.
 */
using System;
using System.Collections.Generic;
using BelreVo.Interop.WelleDor;
using BelreVo.Platform.Application.ICS.Model.DrawStyles;

namespace BelreVo.Platform.Application.ICS.Model
{
    public interface IDataModeStrategy
    {
        IcsDrawStyle GetDrawStyle(IDrawStyleManager manager);
    }

    public interface IDrawStyleCategory : IEquatable<IDrawStyleCategory>
    {
        int YDimensions { get; }
        string Type { get; }
        ISet<string> Roles { get; }
        string PrimaryRole { get; }
        string LabelRole { get; }
        string ColorRole { get; }
        string AbsoluteColorRole { get; }
        string AlternatingDaysColorRole { get; }
        string OffHourColorRole { get; }
        string ActualEstimatesColorRole { get; }
        ISet<DrawStyle> CompatibleFdsChartDrawStyles { get; }
    }

    public interface IDrawStyleStateAction
    {
        void EnterDrawStyleState(IDrawStyleManager manager);
    }
}
