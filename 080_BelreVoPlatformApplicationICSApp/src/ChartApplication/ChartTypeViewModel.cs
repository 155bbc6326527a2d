/*
 * Base for the per-chart-type view models: it holds a canvas and a top toolbar as observable
 * properties that derived constructors assign, and disposes both through the standard dispose
 * pattern, with a flag so repeated calls do nothing.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Application.IcsChart;
using BelreVo.Platform.Application.ICS.Application.Toolbars.TopToolbars;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Application.ChartApplication
{
    public abstract class ChartTypeViewModel : ViewModelBase, IDisposable
    {
        public IcsChartViewModel Canvas
        {
            get { return this._Canvas.Value; }
            protected set { this._Canvas.Value = value; }
        }

        public TopToolbarViewModel TopToolbar
        {
            get { return this._TopToolbar.Value; }
            protected set { this._TopToolbar.Value = value; }
        }

        readonly ObservableProperty<IcsChartViewModel> _Canvas;
        readonly ObservableProperty<TopToolbarViewModel> _TopToolbar;
        bool _IsDisposed;

        /// <summary>
        /// Creates the two properties without values; each derived constructor must assign both
        /// Canvas and TopToolbar, because Dispose calls Dispose on each without a null check.
        /// </summary>
        public ChartTypeViewModel(IServiceProvider services) : base(services)
        {
            this._Canvas = this.CreateProperty<IcsChartViewModel>("Canvas");
            this._TopToolbar = this.CreateProperty<TopToolbarViewModel>("TopToolbar");
        }

        #region IDisposable Members

        public void Dispose()
        {
            this.Dispose(isDisposing: true);
            System.GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Only managed disposal, with isDisposing true, touches Canvas and TopToolbar; the flag is
        /// set either way, so any later call returns at once.
        /// </summary>
        protected virtual void Dispose(bool isDisposing)
        {
            if (_IsDisposed)
                return;

            if (isDisposing)
            {
                this.Canvas.Dispose();
                this.TopToolbar.Dispose();
            }

            _IsDisposed = true;
        }

        #endregion
    }
}
