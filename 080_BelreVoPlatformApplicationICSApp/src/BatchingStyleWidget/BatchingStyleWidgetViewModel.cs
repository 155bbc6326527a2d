using GalaSoft.MvvmLight.Command;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using BelreVo.Platform.Application.ICS.Batching;
using BelreVo.Platform.Application.ICS.Application.Controls;
using BelreVo.Platform.Application.ICS.Application.IdentifierSelectionWidget;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model;
using System.Windows.Input;

namespace BelreVo.Platform.Application.ICS.Application.BatchingStyleWidget
{
    /// <summary>
    /// View model for the Batching Style. Responsible for displaying supported settings for the offline page layouts including:
    /// page layout, grouping by stock id or layout type, stylesheet the user selects, page orientation, and page margin between
    /// charts on the page layouts.
    /// </summary>
    public class BatchingStyleWidgetViewModel : ViewModelBase
    {
        private readonly TransformedProperty<bool, IEnumerable<int>> _pageNumberOptions;
        private readonly RelayCommand _browseStylesetCommand;
        private readonly IdentifierSelectionWidgetViewModel _identifierSelectionVM;
        private readonly RelayCommand<LayoutOption> _layoutSelectedCommand;
        
        /// <summary>
        /// List of charts per page options that are be displayed in the dropdown based on the Landscape check-box.
        /// </summary>
        public IEnumerable<int> PageNumberOptions
        {
            get{ return _pageNumberOptions.Value; }
        }

        /// <summary>
        /// Expose Command to make RelayCommand available to associated control.
        /// </summary>
        public ICommand BrowseStylesetCommand
        {
            get { return _browseStylesetCommand; }
        }
        
        /// <summary>
        /// StateWrapper contains the WorkWith ID list
        /// </summary>
        private ControllerStateWrapper StateWrapper { get; set; }

        /// <summary>
        /// Gets the identifier selection widget VM.
        /// </summary>
        /// <value>The identifier selection VM.</value>
        public IdentifierSelectionWidgetViewModel IdentifierSelectionVM
        {
            get { return _identifierSelectionVM; }
        }

        /// <summary>
        /// Sets the selected identifiers in the context of the widget. This works almost like the 'reset' functionality.
        /// </summary>
        /// <param name="newIds">The new ids.</param>
        private void SetSelectedIdentifiers(IEnumerable<string> newIds)
        {
            IdentifierSelectionVM.Identifiers = IdentifierCollection.AllActive(newIds);
        }

        /// <summary>
        /// Gets the names off all selected identifiers in the dataview Controller state.
        /// </summary>
        public IList<string> GetSelectedIdentifiers()
        {
            return IdentifierSelectionVM.GetSelectedIdentifiers();
        }

        /// <summary>
        /// Gets or sets the mode of identifier selecting allowed in the module.
        /// </summary>
        public IdentifierSelectionMode IdentifierMode
        {
            get { return IdentifierSelectionVM.IdentifierSelectionMode; }
            set { IdentifierSelectionVM.IdentifierSelectionMode = value; }
        }

        /// <summary>
        /// Expose Command to make RelayCommand available to associated control.
        /// </summary>
        public ICommand LayoutSelectedCommand
        {
            get { return _layoutSelectedCommand; }
        }

        /// <summary>
        /// Gets and sets Layout Options in the widget's combo box
        /// </summary>
        public const string LayoutOptionsPropertyName = "LayoutOptions";
        private readonly ObservableProperty<IEnumerable<LayoutOption>> _layoutOptions;
        public IEnumerable<LayoutOption> LayoutOptions
        {
            get { return _layoutOptions.Value; }
            set { _layoutOptions.Value = value; }
        }

        /// <summary>
        /// Gets and sets Charts Per Page for the selected layout
        /// </summary>
        private readonly ObservableProperty<int> _chartsPerPage;
        public int ChartsPerPage
        {
            get { return _chartsPerPage.Value; }
            set { _chartsPerPage.Value = value; }
        }

        /// <summary>
        /// Determines whether Stock Id should be used as page header and footer text.
        /// </summary>
        private const string OrderBySymbolPropertyName = "OrderBySymbol";
        private readonly ObservableProperty<bool> _orderBySymbol;
        public bool OrderBySymbol
        {
            get { return _orderBySymbol.Value; }
            set { _orderBySymbol.Value = value; }
        }

        /// <summary>
        /// Convenience property to convert grouping-by-symbol to/from bool value.
        /// </summary>
        public PageLayoutInfo.GroupByType GroupBy
        {
            // GroupBy has no storage of its own. Any value other than Symbol maps to LayoutType,
            // so a round trip keeps only Symbol or LayoutType.
            get { return OrderBySymbol ? PageLayoutInfo.GroupByType.Ticker : PageLayoutInfo.GroupByType.Chart; }
            set { OrderBySymbol = value == PageLayoutInfo.GroupByType.Ticker; }
        }

        /// <summary>
        /// Determines whether the selected page orientation is Portrait or Landscape
        /// </summary>
        private const string IsLandscapePropertyName = "IsLandscape";
        private readonly ObservableProperty<bool> _isLandscape;
        public bool IsLandscape
        {
            get { return _isLandscape.Value; }
            set { _isLandscape.Value = value; }
        }

        /// <summary>
        /// Convenience property to convert portrait/landscape orientation to/from bool value
        /// </summary>
        public PageLayoutInfo.PageOrientationType Orientation
        {
            // Orientation is stored as IsLandscape, so setting it raises the IsLandscape change
            // and its handler, which rebuilds the layout options.
            get { return IsLandscape ? PageLayoutInfo.PageOrientationType.Landscape : PageLayoutInfo.PageOrientationType.Portrait; }
            set { IsLandscape = value == PageLayoutInfo.PageOrientationType.Landscape; }
        }

        /// <summary>
        /// Represents the Margin width between each of the charts on the page
        /// </summary>
        private const string SpacingPropertyName = "Spacing";
        private readonly ObservableProperty<double> _spacing;
        public double Spacing
        {
            get { return _spacing.Value; }
            set { _spacing.Value = value; }
        }

        /// <summary>
        /// Represents the placement and name of the style set selected by the user
        /// </summary>
        private const string StylesetNamePropertyName = "StylesetName";
        private readonly ObservableProperty<FilePathInfo> _stylesetName;
        public FilePathInfo StylesetName
        {
            get { return _stylesetName.Value; }
            set { _stylesetName.Value = value; }
        }

        /// <summary>
        /// Gets and sets Command to propagate back to the module's Main VM, indicating that identifiers selection has changed
        /// </summary>
        private const string IdentifiersChangedCommandPropertyName = "IdentifiersChangedCommand";
        private readonly ObservableProperty<ICommand> _identifiersChangedCommand;
        public ICommand IdentifiersChangedCommand
        {
            get { return _identifiersChangedCommand.Value; }
            set { _identifiersChangedCommand.Value = value; }
        }

        /// <summary>
        /// Gets the selected <see cref="LayoutType"/> for the current page.
        /// </summary>
        private PageLayoutInfo.LayoutType LayoutType
        {
            get
            {
                // When no option is selected, including when LayoutOptions is empty, this returns
                // Undefined, so GetCurrentLayout can report a layout that the engine never
                // offered.
                var selectedOption = LayoutOptions.FirstOrDefault(opt => opt.IsSelected);
                return selectedOption == null ? PageLayoutInfo.LayoutType.A : selectedOption.Layout;
            }
        }
        
    /// <summary>
    /// Gets the current state of the layout, mainly derived from the selected UI component.
    /// </summary>
    public PageLayoutInfo GetCurrentLayout()
    {
        return new PageLayoutInfo { ChartsPerPage = ChartsPerPage, Layout = LayoutType, PageOrientation = Orientation, GroupBy = GroupBy };
    }

    /// <summary>
    /// Sets the current layout in the UI. Updates the layout options available as well as the layout in the combo box.
    /// </summary>
    public void SetCurrentLayout(PageLayoutInfo layout)
    {
        var validLayouts = PageLayoutEngine.GetSupportedLayouts(layout.ChartsPerPage, layout.PageOrientation);
        var numChartsPerPage = layout.ChartsPerPage;
        var currentLayout = layout.Layout;

        // When the engine supports no layout for the requested count and orientation, the page
        // falls back to one chart with an Undefined layout. Nothing then matches Undefined below,
        // so OnLayoutOptionsChange keeps the first option.
        if (!validLayouts.Any())
        {
            numChartsPerPage = 1;
            currentLayout = PageLayoutInfo.LayoutType.A;
        }

        // Orientation is written before ChartsPerPage, because changing it can reset ChartsPerPage
        // to 1 through OnOrientationChange. Writing the count afterwards keeps the requested
        // value.
        Orientation = layout.PageOrientation;
        ChartsPerPage = numChartsPerPage;
        GroupBy = layout.GroupBy;
        // Assigning LayoutOptions raises OnLayoutOptionsChange, which may select an option. The
        // loop then overrides that choice, so at most the option matching currentLayout stays
        // selected.
        LayoutOptions = CreateLayoutOptions();
        foreach (var opt in LayoutOptions)
        {
            opt.IsSelected = opt.Layout == currentLayout;
        }
    }

    /// <summary>
    /// Allow widget to be set and read.
    /// </summary>
    public BatchOptions BatchOptions
    {
        get
        {
            return new BatchOptions
            {
                PageLayout = GetCurrentLayout(), 
                PageMargin = new PageMarginInfo { ChartSpacing = Spacing },
                StylesetGuiPathInfo = StylesetName,
                Tickers = GetSelectedIdentifiers()
            };
        }
        set
        {
            // A null PageMargin or PageLayout on the value is not checked here and fails on first
            // use.
            if (null == value) throw new ArgumentNullException("value");

            SetCurrentLayout(value.PageLayout);
            Spacing = value.PageMargin.ChartSpacing;
            // An empty style set path does not clear the current one. The previous StylesetName is
            // kept.
            if (FilePathInfo.Empty != value.StylesetGuiPathInfo)
            {
                StylesetName = value.StylesetGuiPathInfo; 
            }
            // The set always switches identifier selection to Multiple. An empty or null ticker
            // list leaves the current identifiers untouched instead of clearing them.
            IdentifierMode = IdentifierSelectionMode.Multiple;
            if (value.Tickers != null && value.Tickers.Any()) SetSelectedIdentifiers(value.Tickers);
        }
    }
        
    /// <summary>
    /// Constructor that initializes the model
    /// </summary>
    public BatchingStyleWidgetViewModel(IServiceProvider services, BatchOptions batchOptions, string primaryID) : base(services)
    {
        if (null == batchOptions)
        {
            throw new ArgumentNullException("batchOptions");
        }

        // The view model reads State and IStaticResourceManager from the service provider at
        // construction; a missing service throws here, before any property exists.
        var internalState = this.Services.GetServiceOrThrow<State>();

        StateWrapper = new ControllerStateWrapper(internalState, this.Services.GetServiceOrThrow<IStaticResourceManager>());
        _identifierSelectionVM = new IdentifierSelectionWidgetViewModel(services, batchOptions.Tickers, primaryID);
        
        // Every observable property must be created before SetCurrentLayout runs below, because
        // that call writes Orientation, ChartsPerPage, GroupBy and LayoutOptions through these
        // fields.
        _orderBySymbol = CreateProperty(OrderBySymbolPropertyName, batchOptions.PageLayout.GroupBy == PageLayoutInfo.GroupByType.Ticker);
        _isLandscape = CreateProperty(IsLandscapePropertyName, batchOptions.PageLayout.PageOrientation == PageLayoutInfo.PageOrientationType.Landscape);
        _spacing = CreateProperty(SpacingPropertyName, batchOptions.PageMargin.ChartSpacing);
        _chartsPerPage = CreateProperty("ChartsPerPage", batchOptions.PageLayout.ChartsPerPage);
        _stylesetName = CreateProperty(StylesetNamePropertyName, batchOptions.StylesetGuiPathInfo);
        _layoutOptions = CreateProperty(LayoutOptionsPropertyName, Enumerable.Empty<LayoutOption>());
        _pageNumberOptions = TransformProperty<bool, IEnumerable<int>>(nameof(PageNumberOptions), this, SetPageNumberOptions, IsLandscapePropertyName);
        // The handlers are attached before the initial SetCurrentLayout, so the constructor's own
        // writes already rebuild the layout options and pick a selection.
        _chartsPerPage.ValueChanged += OnPageNumberChange;
        _isLandscape.ValueChanged += OnOrientationChange;
        _layoutOptions.ValueChanged += OnLayoutOptionsChange;
        _identifiersChangedCommand = CreateProperty<ICommand>(IdentifiersChangedCommandPropertyName);

        // This runs after the handlers are wired, so an unsupported saved layout falls back to one
        // chart per page with no selected layout, the same as a later set of BatchOptions.
        SetCurrentLayout(batchOptions.PageLayout);
        _browseStylesetCommand = new RelayCommand(BrowseStylesetCommandHandler);
        _layoutSelectedCommand = new RelayCommand<LayoutOption>(LayoutOptionSelectedCommandHandler);
        // Property changes from the identifier widget are re-raised under the same name on this
        // view model, so bindings on either one see them.
        _identifierSelectionVM.PropertyChanged += (s, a) => OnPropertyChanged(a.PropertyName);
    }

    /// <summary>
    /// The options are plain reference objects, so the change is raised by hand under LayoutOptions
    /// for views bound to the list. The argument must not be null.
    /// </summary>
    private void LayoutOptionSelectedCommandHandler(LayoutOption optSel)
    {
        foreach (var opt in LayoutOptions)
        {
            opt.IsSelected = false;
        }
        optSel.IsSelected = true;
        OnPropertyChanged(LayoutOptionsPropertyName);
    }

    /// <summary>
    /// The selection carries over from the old options to the new ones by layout type. If the old
    /// list had no selection, or the new list lacks that type, the first new option is used.
    /// Nothing is selected when the new list is empty.
    /// </summary>
    private void OnLayoutOptionsChange(object sender, ValueChangedEventArgs<IEnumerable<LayoutOption>> args)
    {
        var oldOptions = args.OldValue ?? Enumerable.Empty<LayoutOption>();
        var prevSelectedOpt = oldOptions.FirstOrDefault(opt => opt.IsSelected);
        LayoutOption selectedOpt;

        // If we can't find an old selected option, or if no option has the same layout, select first option
        if (null == prevSelectedOpt || !LayoutOptions.Any(opt => opt.Layout == prevSelectedOpt.Layout))
        {
            selectedOpt = LayoutOptions.FirstOrDefault();
        }
        else
        {
            selectedOpt = LayoutOptions.FirstOrDefault(opt => opt.Layout == prevSelectedOpt.Layout);
        }

        if (null == selectedOpt) return;

        selectedOpt.IsSelected = true;    
    }

    private void OnOrientationChange(object sender, ValueChangedEventArgs<bool> args)
    {
        // The count is taken from the selected option and not from ChartsPerPage; with no
        // selection it defaults to 1. If the new orientation supports no layouts for that count,
        // ChartsPerPage is reset to 1.
        var chartsPerPage = 1;
        var prevSelectedOption = LayoutOptions.FirstOrDefault(opt => opt.IsSelected);

        if (null != prevSelectedOption) chartsPerPage = prevSelectedOption.ChartsPerPage;
        
        var orientation = IsLandscape ?
                          PageLayoutInfo.PageOrientationType.Landscape :
                          PageLayoutInfo.PageOrientationType.Portrait;

        var supportedLayouts = PageLayoutEngine.GetSupportedLayouts(chartsPerPage, orientation);

        if (!supportedLayouts.Any())
        {
            // This write can raise OnPageNumberChange, which already rebuilds LayoutOptions. The
            // rebuild below then runs a second time with the same count.
            ChartsPerPage = 1;
        }

        // The rebuild always runs, even when the count is unchanged, because the supported layouts
        // and images depend on orientation.
        LayoutOptions = CreateLayoutOptions();
    }

    private void OnPageNumberChange(object sender, ValueChangedEventArgs<int> args)
    {
        LayoutOptions = CreateLayoutOptions();
    }

    /// <summary>
    /// Creates LayoutOptions
    /// </summary>
    private IEnumerable<LayoutOption> CreateLayoutOptions()
    {
        var orientation = IsLandscape ?
                          PageLayoutInfo.PageOrientationType.Landscape :
                          PageLayoutInfo.PageOrientationType.Portrait;

        // The options are made fresh every time, so any IsSelected state on the previous objects
        // is lost. OnLayoutOptionsChange restores it by layout type.
        var pageLayouts = PageLayoutEngine.GetSupportedLayouts(ChartsPerPage, orientation);

        var retVal = new Collection<LayoutOption>();

        foreach (var pageLayout in pageLayouts)
        {
            retVal.Add(new LayoutOption(pageLayout, ChartsPerPage, IsLandscape));
        }

        return retVal;
    }

    /// <summary>
    /// Create <see cref="PageNumberOptions"/>
    /// </summary>
    private IEnumerable<int> SetPageNumberOptions(bool isLandscape)
    {
        // The dropdown list depends only on orientation. It is recomputed through the transformed
        // property whenever IsLandscape changes.
        return PageLayoutEngine.GetSupportedChartsPerPage(isLandscape ? PageLayoutInfo.PageOrientationType.Landscape :
                                                          PageLayoutInfo.PageOrientationType.Portrait);
    }
    
    /// <summary>
    /// Invoke style picker when Browse button is clicked.
    /// </summary>
    private void BrowseStylesetCommandHandler()
    {
        var stylesheetSrv = this.Services.GetServiceOrThrow<IStylesetsServices>();

        //Get selected stylesheet file path
        var sltyFilePath = stylesheetSrv.ChooseStyleset();

        // When the chooser returns Empty, taken here as cancelled, the current style set is kept.
        if (FilePathInfo.Empty == sltyFilePath) return;
            
        //Assign selected path to the text box
        StylesetName = sltyFilePath;
    }

    /// <summary>
    /// Class used by the Layout option list to show various layouts combined with Page Orientation, Page Portrait/Landscape, and Page Number
    /// </summary>
    public class LayoutOption : ObservableObject
    {
        private readonly ObservableProperty<bool> _isSelected;

        public string Id { get; private set; } 

        /// <summary>
        /// pageLayout represents page layout type by using Page Numbers
        /// </summary>
        public PageLayoutInfo.LayoutType Layout { get; private set; }

        /// <summary>
        /// chartsPerPage represents the Page Number value
        /// </summary>
        public int ChartsPerPage { get; private set; }
        public string ImageUri { get; private set; }

        public bool IsSelected
        {
            get { return _isSelected.Value; }
            set { _isSelected.Value = value; }
        }

        /// <summary>
        /// Default Constructor with assignment of all necessary parameters
        /// </summary>
        public LayoutOption(PageLayoutInfo.LayoutType layout, int chartsPerPage, bool isLandscape)
        {
            Layout = layout;
            ChartsPerPage = chartsPerPage;
            _isSelected = CreateProperty("IsSelected", false);
            
            // Set image 
            string prefixOrientation = isLandscape ?
                                       "SvgLandscapeLayouts" :
                                       "SvgPortraitLayouts";

            // The numeric value of the layout enum is part of the image file name and of Id.
            // Renumbering the enum changes both.
            int layoutInt = (int)Layout;
            // resource uri + drop down list images
            ImageUri = string.Format("pack://application:,,,/ICS_Application;component/Resources/{0}/{1}_{2}.svg",
                                     prefixOrientation,
                                     chartsPerPage,
                                     layoutInt);
            // Id combines the count with the layout number. For example, four charts with layout
            // value 2 give "4_2", and landscape and portrait options share the same Id.
            Id = string.Format("{0}_{1}", chartsPerPage, layoutInt);
        }
    }

    }
}
