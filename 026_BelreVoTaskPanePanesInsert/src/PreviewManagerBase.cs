/*
 * Abstract base for preview managers. Subclasses update and clear the preview and report whether
 * the preview type is visible; unless overridden, hasDisplayIssue returns false and Dispose does
 * nothing.
 */
using System;
using System.Windows;

using BelreVo.Utilities.Atlas;

using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Insert.ViewModels;
using BelreVo.TaskPane.FuelService;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.ReferenceManagerWrapper;

namespace BelreVo.TaskPane.Panes.Insert
{
    public abstract class PreviewManagerBase : IDisposable
    {
        public abstract void UpdatePreview(InsertControlViewModelBase vm);

        public virtual bool hasDisplayIssue(InsertControlViewModelBase vm)
        {
            return false;
        }

        public abstract void ClearPreview();

        public virtual void Dispose()
        { }

        public abstract bool IsVisiblePreviewType { get; }
    }
}
