/*
 * Abstract base for the rows of the plot options list, each standing for a single series or a
 * series group. It holds the owning plot and the model proxy, and exposes the common bindable
 * members that subclasses fill in. It builds three commands once, in its constructor. Delete
 * defers to the subclass's CanDelete and DeleteAsync. Refresh and apply act on the subclass's
 * Options. The name constants identify the bindable properties.
 */
using System;
using System.Windows.Input;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using GalaSoft.MvvmLight.Command;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions
{
    /// <summary>
    /// Base view model for a series or a series group shown in the plot options.
    /// </summary>
    public abstract class SeriesBaseViewModel : PlotOptionsElementViewModel
    {
        public SeriesBaseViewModel(
            IServiceProvider services,
            PlotViewModel plot,
            ModelProxy model) : base(services)
        {
            if (null == plot) { throw new ArgumentNullException("plot"); }
            if (null == model) { throw new ArgumentNullException("model"); }

            _Plot = plot;
            _Model = model;

            // CanDelete is wrapped in a lambda, so the abstract member is read each time the
            // command checks whether it can execute, not during base construction.
            var deleteCommand = new RelayCommand(DeleteAsync, () => CanDelete);
            _DeleteCommand = CreateProperty<ICommand>(DeleteCommandPropertyName, deleteCommand);

            // Options is read when the command runs, not here. Derived classes assign their
            // options after this base constructor finishes, so reading it here would be too early.
            var refreshOptionsCommand = new RelayCommand(() => Options.Refresh());
            _RefreshOptionsCommand = CreateProperty<ICommand>(RefreshOptionsCommandPropertyName, refreshOptionsCommand);

            // Starts the options' ApplyAsync when the command runs; the command does not wait for
            // the returned task.
            var applyOptionsCommand = new RelayCommand(() => Options.ApplyAsync());
            _ApplyOptionsCommand = CreateProperty<ICommand>(ApplyOptionsCommandPropertyName, applyOptionsCommand);
        }

        public const string OrdinalPropertyName = "Ordinal";

        public abstract int Ordinal { get; }

        public const string IdLabelPropertyName = "IdLabel";

        public abstract string IdLabel { get; }

        public const string DescriptionPropertyName = "Description";

        public abstract string Description { get; }

        public const string OptionsPropertyName = "Options";

        public abstract SeriesBaseOptionsViewModel Options { get; }

        public const string ReplaceSeriesWidgetPropertyName = "ReplaceSeriesWidget";

        public abstract AddSeriesWidget.ReplaceSeriesWidgetViewModel ReplaceSeriesWidget { get; }

        public const string CanReplacePropertyName = "CanReplace";

        public abstract bool CanReplace { get; }

        public const string CanDeletePropertyName = "CanDelete";

        public abstract bool CanDelete { get; }

        public abstract void DeleteAsync();

        public const string DeleteCommandPropertyName = "DeleteCommand";

        public ICommand DeleteCommand
        {
            get { return _DeleteCommand.Value; }
        }

        public const string RefreshOptionsCommandPropertyName = "RefreshOptionsCommand";

        public ICommand RefreshOptionsCommand
        {
            get { return _RefreshOptionsCommand.Value; }
            // Refresh and apply commands have protected setters, so subclasses can swap them. The
            // delete command cannot be replaced.
            protected set { _RefreshOptionsCommand.Value = value; }
        }

        public const string ApplyOptionsCommandPropertyName = "ApplyOptionsCommand";

        public ICommand ApplyOptionsCommand
        {
            get { return _ApplyOptionsCommand.Value; }
            protected set { _ApplyOptionsCommand.Value = value; }
        }

        /// <summary>
        /// Defaults to a single series; the group subclass overrides this to true.
        /// </summary>
        public virtual bool IsGroup
        {
            get { return false; }
        }

        protected PlotViewModel Plot
        {
            get { return _Plot; }
        }

        internal ModelProxy Model
        {
            get { return _Model; }
        }

        private readonly PlotViewModel _Plot;

        private readonly ModelProxy _Model;

        private readonly ObservableProperty<ICommand> _DeleteCommand;

        private readonly ObservableProperty<ICommand> _RefreshOptionsCommand;

        private readonly ObservableProperty<ICommand> _ApplyOptionsCommand;
    }
}
