namespace BelreVo.Platform.Application.ICS.Application.Dialogs.DrawingToolOptions
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using System.Linq;
    using System.Threading.Tasks;
    using BelreVo.Platform.Application.ICS.Application.Infrastructure;
    using BelreVo.Platform.Application.ICS.Application.Panes.Drawing;
    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.General.Composition;
    using BelreVo.Platform.Application.ICS.Model;
    using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;

    /// <summary>
    /// The view model containing all UI relevant data for configuration options.
    /// </summary>
    public class DrawingToolOptionCollectionViewModel : ViewModelBase
    {
        /// <summary>
        /// Configuration option affinities indicating how the options are used (either for tool types of tool instances, etc.).
        /// </summary>
        private readonly ConfigurationOptionAffinities _optionAffinities;

        #region Category Property

        /// <summary>
        /// Name for Category property name.
        /// </summary>
        private const string CategoriesPropertyName = "Categories";

        /// <summary>
        /// Computed property to store the groupings for the different categories of options.
        /// </summary>
        private readonly ComputedProperty<IEnumerable<DrawingToolOptionCategoryViewModel>> _categories;
        #endregion

        #region SelectedCategory Property

        /// <summary>
        /// Name for the SelectedCategory property.
        /// </summary>
        private const string SelectedCategoryPropertyName = "SelectedCategory";

        /// <summary>
        /// Observable property to store the currently selected category for options.
        /// </summary>
        private readonly ObservableProperty<DrawingToolOptionCategoryViewModel> _selectedCategory;
        #endregion

        #region Options Property

        /// <summary>
        /// Name of the options property.
        /// </summary>
        private const string OptionsPropertyName = "Options";

        /// <summary>
        /// Observable property to store the readily available configuration options.
        /// </summary>
        private readonly ObservableProperty<IEnumerable<ConfigurationOption>> _options;
        #endregion

        #region ShouldSaveToolTypeOptionsAsDefaultSettings Property

        /// <summary>
        /// Name of the ShouldSaveToolTypeOptionsAsDefaultSettings property.
        /// </summary>
        private const string ShouldSaveToolTypeOptionsAsDefaultSettingsPropertyName = "ShouldSaveToolTypeOptionsAsDefaultSettings";

        /// <summary>
        /// Observable property to store the value indicating if the user wants the tool type options to be saved as default settings.
        /// </summary>
        private readonly ObservableProperty<bool> _shouldSaveToolTypeOptionsAsDefaultSettings;
        #endregion

        #region IsSaveAsDefaultSettingsAvailable Property

        /// <summary>
        /// Name of the IsSaveAsDefaultSettingsAvailable property.
        /// </summary>
        private const string IsSaveAsDefaultSettingsAvailablePropertyName = "IsSaveAsDefaultSettingsAvailable";

        /// <summary>
        /// Computed property to store the value indicating if the user can set the tool type options as default settings.
        /// </summary>
        private readonly ComputedProperty<bool> _isSaveAsDefaultSettingsAvailable;
        #endregion

        #region IsSaveAsDefaultSettingsVisible Property

        /// <summary>
        /// Name of the IsSaveAsDefaultSettingsVisible property.
        /// </summary>
        private const string IsSaveAsDefaultSettingsVisiblePropertyName = "IsSaveAsDefaultSettingsVisible";

        /// <summary>
        /// Observable property to store the value indicating if the save as default settings button should be rendered.
        /// </summary>
        private readonly ObservableProperty<bool> _isSaveAsDefaultSettingsVisible;
        #endregion

        /// <summary>
        /// Stores the reference to the <see cref="DrawingToolOptionsViewModel"/> that the instance of the <see cref="DrawingToolOptionCollectionViewModel" /> was built around.
        /// This is done to support composite details UI.
        /// </summary>
        private readonly DrawingToolOptionsViewModel _standaloneCompositeOptionForDetailsDrawingTool;

        /// <summary>
        /// Gets the category groupings for the different configuration options.
        /// </summary>
        public IEnumerable<DrawingToolOptionCategoryViewModel> Categories
        {
            get
            {
                return this._categories.Value;
            }
        }
        
        /// <summary>
        /// Gets or sets the currently selected configuration option category.
        /// </summary>
        public DrawingToolOptionCategoryViewModel SelectedCategory
        {
            get
            {
                return this._selectedCategory.Value;
            }

            set
            {
                this._selectedCategory.Value = value;
            }
        }

        /// <summary>
        /// Gets or sets the readily available configuration options.
        /// </summary>
        public IEnumerable<ConfigurationOption> Options
        {
            // Only the category computation reads Options; the setter is public so callers can
            // replace the set and trigger regrouping through the dependency on Options.
            private get
            {
                return this._options.Value;
            }

            set
            {
                // The input is materialized once so a lazy or changing sequence is not
                // re-enumerated each time the categories are recomputed; a null value throws here.
                this._options.Value = value.ToArray();
            }
        }
        
        /// <summary>
        /// Gets or sets a value indicating if the user wants to save the tool type options as default settings.
        /// </summary>
        public bool ShouldSaveToolTypeOptionsAsDefaultSettings
        {
            get
            {
                return this._shouldSaveToolTypeOptionsAsDefaultSettings.Value;
            }

            set
            {
                this._shouldSaveToolTypeOptionsAsDefaultSettings.Value = value;
            }
        }

        /// <summary>
        /// Gets a value indicating if the user is able to save the current configuration option set as default settings.
        /// </summary>
        public bool IsSaveAsDefaultSettingsAvailable
        {
            get
            {
                return this._isSaveAsDefaultSettingsAvailable.Value;
            }
        }

        /// <summary>
        /// Gets or sets a value indicating if the save as default settings button should be rendered.
        /// </summary>
        public bool IsSaveAsDefaultSettingsVisible
        {
            get
            {
                return this._isSaveAsDefaultSettingsVisible.Value;
            }

            set
            {
                this._isSaveAsDefaultSettingsVisible.Value = value;
            }
        }

        /// <summary>
        /// Gets the <see cref="DrawingToolOptionsViewModel" /> for which the instance of the <see cref="DrawingToolOptionCollectionViewModel" /> should be built.
        /// </summary>
        public DrawingToolOptionsViewModel StandaloneCompositeOptionForDetailsDrawingTool
        {
            get
            {
                return this._standaloneCompositeOptionForDetailsDrawingTool;
            }
        }
        
        /// <summary>
        /// Generates the set of user configuration options for the current set of options.
        /// </summary>
        /// <returns>Task containing the set of configuration options.</returns>
        public Task<ConfigurationOption[]> GenerateUserSetOptionsAsync()
        {
            // Only generate options if this doesn't represent the composite option for details tool type.
            if (this._standaloneCompositeOptionForDetailsDrawingTool == null)
            {
                // Collects one task per option view model across every category, in category
                // order, so the result array keeps the same order as the categories and the
                // options inside them.
                Task<ConfigurationOption>[] getConfigOptionsTasks = this.Categories.SelectMany(catVm => catVm.Options.Select(optionVm => optionVm.GenerateConfigurationOptionAsync())).ToArray();

                // The projection runs on the UI thread only when every task ran to completion, so
                // reading Result cannot block or rethrow there; a fault or cancel in any option
                // task leaves the returned task without a result array.
                return this.Services.GetServiceOrThrow<ICoordinator>().ContinueOnUI(
                    Tasks.WhenAll(getConfigOptionsTasks),
                    () => getConfigOptionsTasks.Select(c => c.Result).ToArray(),
                    TaskContinuationOptions.OnlyOnRanToCompletion);
            }

            // The composite details variant contributes no options of its own, so it always yields
            // an empty array rather than a null.
            return Tasks.FromResult(new ConfigurationOption[0]);
        }

        /// <summary>
        /// Creates a new instance of the <see cref="DrawingToolOptionCollectionViewModel" /> type for the given <see cref="DrawingToolOptionsViewModel"/>.
        /// </summary>
        /// <param name="services">The set of UI related services.</param>
        /// <param name="standaloneCompositeOptionForDetailsDrawingTool">The details tool type <see cref="DrawingToolOptionsViewModel" /> for which the <see cref="DrawingToolOptionCollectionViewModel" /> should be created.</param>
        /// <returns>The new <see cref="DrawingToolOptionCollectionViewModel" />.</returns>
        public static DrawingToolOptionCollectionViewModel CreateStandaloneCompositeOptionForDetailsDrawingToolTypeViewModel([UIServices] IServiceProvider services, DrawingToolOptionsViewModel standaloneCompositeOptionForDetailsDrawingTool)
        {
            // The composite details variant requires a view model to wrap, because a null one
            // would make it indistinguishable from an ordinary tool type collection.
            Contract.Requires(standaloneCompositeOptionForDetailsDrawingTool != null);
            // An empty option set is passed because the categories for this variant come from the
            // wrapped view model, not from Options.
            return new DrawingToolOptionCollectionViewModel(
                services,
                Enumerable.Empty<ConfigurationOption>(),
                ConfigurationOptionAffinities.ToolType,
                standaloneCompositeOptionForDetailsDrawingTool);
        }

        /// <summary>
        /// Creates a new instance of the <see cref="DrawingToolOptionCollectionViewModel" /> type for the given set of options intended for modifying the tool type.
        /// </summary>
        /// <param name="services">The set of UI related services.</param>
        /// <param name="options">The set of configuration options for which the <see cref="DrawingToolOptionCollectionViewModel" /> should be created.</param>
        /// <returns>The new <see cref="DrawingToolOptionCollectionViewModel" />.</returns>
        public static DrawingToolOptionCollectionViewModel CreateToolTypeViewModel([UIServices] IServiceProvider services, IEnumerable<ConfigurationOption> options)
        {
            return new DrawingToolOptionCollectionViewModel(services, options, ConfigurationOptionAffinities.ToolType, standaloneCompositeOptionForDetailsDrawingTool: null);
        }

        /// <summary>
        /// Creates a new instance of the <see cref="DrawingToolOptionCollectionViewModel" /> type for the given set of options intended for modifying the tool instance.
        /// </summary>
        /// <param name="services">The set of UI related services.</param>
        /// <param name="options">The set of configuration options for which the <see cref="DrawingToolOptionCollectionViewModel" /> should be created.</param>
        /// <returns>The new <see cref="DrawingToolOptionCollectionViewModel" />.</returns>
        public static DrawingToolOptionCollectionViewModel CreateToolInstanceViewModel([UIServices] IServiceProvider services, IEnumerable<ConfigurationOption> options)
        {
            return new DrawingToolOptionCollectionViewModel(services, options, ConfigurationOptionAffinities.ToolInstance, standaloneCompositeOptionForDetailsDrawingTool: null);
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="DrawingToolOptionCollectionViewModel"/> class.
        /// </summary>
        /// <param name="services">The set of UI related services.</param>
        /// <param name="options">The set of configuration options for which the <see cref="DrawingToolOptionCollectionViewModel" /> should be created.</param>
        /// <param name="optionAffinities">The affinities needed by the given set of options (tool type options, tool instance options, etc.).</param>
        /// <param name="standaloneCompositeOptionForDetailsDrawingTool">Provides the reference to the <see cref="DrawingToolOptionsViewModel" /> on details type view if one exists.</param>
        private DrawingToolOptionCollectionViewModel([UIServices] IServiceProvider services, IEnumerable<ConfigurationOption> options, ConfigurationOptionAffinities optionAffinities, DrawingToolOptionsViewModel standaloneCompositeOptionForDetailsDrawingTool = null)
            : base(services)
        {
            // Options is copied with ToArray below, so a null sequence must be rejected before
            // that call.
            Contract.Requires(options != null);

            this._standaloneCompositeOptionForDetailsDrawingTool = standaloneCompositeOptionForDetailsDrawingTool;

            this._optionAffinities = optionAffinities;

            // Initialize VM properties
            this._options = this.CreateProperty<IEnumerable<ConfigurationOption>>(OptionsPropertyName, options.ToArray());
            // Both flags start as false, so saving as default stays unavailable until a caller
            // makes the button visible.
            this._shouldSaveToolTypeOptionsAsDefaultSettings = this.CreateProperty(ShouldSaveToolTypeOptionsAsDefaultSettingsPropertyName, false);
            this._isSaveAsDefaultSettingsVisible = this.CreateProperty(IsSaveAsDefaultSettingsVisiblePropertyName, false);

            // The selected category must exist before the categories are computed, since computing
            // them writes SelectedCategory.
            this._selectedCategory = this.CreateProperty<DrawingToolOptionCategoryViewModel>(SelectedCategoryPropertyName);
            this._categories = this.ComputeProperty<IEnumerable<DrawingToolOptionCategoryViewModel>>(CategoriesPropertyName, this.ComputeOptionCategories);
            // Replacing Options recomputes the categories, which in turn resets the selection to
            // the first category.
            this._categories.AddDependency(this, OptionsPropertyName);

            this._isSaveAsDefaultSettingsAvailable = this.ComputeProperty(IsSaveAsDefaultSettingsAvailablePropertyName, this.ComputeIsSaveAsDefaultSettingsAvailable);
            // Only a change of SelectedCategory re-evaluates availability; toggling
            // IsSaveAsDefaultSettingsVisible alone does not, so visibility should be set before a
            // category is selected or the cached value can be stale.
            this._isSaveAsDefaultSettingsAvailable.AddDependency(this, SelectedCategoryPropertyName);
        }

        /// <summary>
        /// Computes the value for the <see cref="IsSaveAsDefaultSettingsAvailable"/> property which determines if the
        /// user is able to save the given set of configuration options as default settings.
        /// </summary>
        /// <returns>Result value of the computed property.</returns>
        private bool ComputeIsSaveAsDefaultSettingsAvailable()
        {
            // A hidden save button always means saving is unavailable, whatever the selected
            // category holds.
            if (!this.IsSaveAsDefaultSettingsVisible)
            {
                return false;
            }

            var selectedCategory = this.SelectedCategory;
            // No selection occurs when the options produce no categories, in which case there is
            // nothing to save.
            if (selectedCategory == null)
            {
                return false;
            }

            // Every option in the selected category must carry the ToolType flag; one
            // instance-only option blocks saving, while an empty category passes because All is
            // true on an empty sequence.
            return selectedCategory.Options.All(o => o.OptionAffinities.HasFlag(ConfigurationOptionAffinities.ToolType));
        }

        /// <summary>
        /// Filters the given option by its affinities to the given option type.
        /// </summary>
        /// <param name="option">The option to be filtered.</param>
        /// <param name="targetOptionAffinities">The affinities that identifies the option type.</param>
        /// <returns>Value indicating whether or not the given option has affinities with the given target option affinities.</returns>
        private bool FilterOptionByAffinities(ConfigurationOption option, ConfigurationOptionAffinities targetOptionAffinities)
        {
            Contract.Requires(option != null);
            return this.Services.GetServiceOrThrow<IDrawingToolConfigurationOptionService>().FilterOptionByAffinities(option, targetOptionAffinities);
        }

        /// <summary>
        /// Computes the option categories from the given <see cref="ConfigurationOption"/> set.
        /// </summary>
        /// <returns>Result value of the computed property.</returns>
        private DrawingToolOptionCategoryViewModel[] ComputeOptionCategories()
        {
            // Exactly one of the two branches below assigns this, so the array is never null when
            // FirstOrDefault runs.
            DrawingToolOptionCategoryViewModel[] configurationCategoryViewModels = null;

            if (this._standaloneCompositeOptionForDetailsDrawingTool == null)
            {
                configurationCategoryViewModels = ComputeCategoriesFromOptionCollection();
            }
            else
            {
                configurationCategoryViewModels = ComputeCategoryFromStandaloneCompositeOptionForDetailsDrawingToolOptionViewModel();
            }

            // Default to first option category
            this.SelectedCategory = configurationCategoryViewModels.FirstOrDefault();

            // The selection side effect above happens on every recomputation, so any category
            // picked by the user is lost when Options changes.
            return configurationCategoryViewModels;
        }

        /// <summary>
        /// Computes the DrawingToolOptionCategoryViewModel with it's category set to the <see cref="OptionsPropertyName"/> and it's options set to that of the options set present on the <see cref="DrawingToolOptionsViewModel"/> that was used when instance of the <see cref="DrawingToolOptionCollectionViewModel" /> built. 
        /// </summary>
        /// <returns>The DrawingToolOptionCategoryViewModel as described above.</returns>
        private DrawingToolOptionCategoryViewModel[] ComputeCategoryFromStandaloneCompositeOptionForDetailsDrawingToolOptionViewModel()
        {
            // Since there will only be one category supported for type level composite options we directly create the category.
            // The composite view model is no tool option of this version: the category lists no
            // options of its own, and the composite is applied through DrawingToolOptionsViewModel.
            return new DrawingToolOptionCategoryViewModel[] { new DrawingToolOptionCategoryViewModel(this.Services, OptionsPropertyName, new ToolOptionViewModelBase[0]) };
        }

        /// <summary>
        /// Computes the DrawingToolOptionCategoryViewModel based on the options set present in the collection.
        /// </summary>
        /// <returns>The DrawingToolOptionCategoryViewModel as described above.</returns>
        private DrawingToolOptionCategoryViewModel[] ComputeCategoriesFromOptionCollection()
        {
            IDrawingToolConfigurationOptionService configOptionService = this.Services.GetServiceOrThrow<IDrawingToolConfigurationOptionService>();
            // Only options matching this collection's affinities are kept, so a tool type
            // collection and a tool instance collection built from the same options can show
            // different categories.
            IEnumerable<ConfigurationOption> affinityMatchingOptions = this.Options.Where(option => this.FilterOptionByAffinities(option, this._optionAffinities));

            // Options are ordered by the ordinal of their classification, which is looked up again
            // on every comparison.
            IComparer<ConfigurationOption> orderByClassificationOrdinal = new ComparisonComparer<ConfigurationOption>(
                (l, r) =>
                {
                    var lOptionClassification = configOptionService.GetOptionClassification(l.Descriptor);
                    var rOptionClassification = configOptionService.GetOptionClassification(r.Descriptor);
                    return lOptionClassification.Ordinal.CompareTo(rOptionClassification.Ordinal);
                });

            return affinityMatchingOptions
                .GroupBy(option =>
                {
                    ConfigurationOptionDescriptor optionDescriptor = option.Descriptor;
                    var optionDescriptorClassification = configOptionService.GetOptionClassification(optionDescriptor);
                    return optionDescriptorClassification.CategoryName;
                })
                .OrderBy((lhsGroup, rhsGroup) => orderByClassificationOrdinal.Compare(lhsGroup.First(), rhsGroup.First()))
                .Select(group =>
                {
                    var optionViewModels = group
                        .OrderBy(orderByClassificationOrdinal.Compare)
                        .Select(option => ToolOptionViewModelFactory.CreateViewModel(this.Services, option));

                    return new DrawingToolOptionCategoryViewModel(
                        this.Services,
                        group.Key,
                        optionViewModels);
                })
                .ToArray();
        }
    }
}
