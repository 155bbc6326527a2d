/*
 * Item grouped into categories: gives its organization value, resolves a category per depth and
 * value, and signals changes.
 */
using System;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Application
{
    public interface IOrganizingItem<T>
        where T : class
    {
        WeakAwareEvent<ValueChangedEventArgs<T>> OrganizedValueChanged { get; }

        T GetCategory(Int32 depth, Object value);

        Object OrganizationValue { get; }
    }
}
