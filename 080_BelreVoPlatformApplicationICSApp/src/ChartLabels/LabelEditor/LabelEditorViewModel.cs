/*
 * Backs the label editor dialog, which creates a chart property or edits an existing one: name,
 * formula, id type and custom ids. Every name in typeAheadSource is loaded into a ternary search
 * tree. Each time Formula is set, FindMatches looks up the last word in that tree, fills
 * MatchingProperties and preselects the first match. IntelliReplaceFormula, called from the
 * dialog's Tab, Enter and double-click handlers, swaps that word for the selected property's tag.
 * Validation goes through IDataErrorInfo: the indexer recomputes the OK state, then returns the
 * InputValidator result. The preview is resolved asynchronously by the chart proxy and written
 * back on the UI thread.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Threading.Tasks;

using BelreVo.Platform.Application.ICS.Application.Controls;
using BelreVo.Platform.Application.ICS.Application.Dialogs;
using BelreVo.Platform.Application.ICS.Application.PropertyLibrary;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Property;
using BelreVo.Platform.Application.ICS.Model.Property.Definition;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using GalaSoft.MvvmLight.Command;

namespace BelreVo.Platform.Application.ICS.Application.ChartLabels.LabelEditor
{
    public class LabelEditorViewModel : BaseDialogViewModel, IDataErrorInfo
    {
        /// <summary>
        /// The name under which _localExchange is bound, so change notifications for LocalExchange
        /// use this string.
        /// </summary>
        public static readonly string LocalExchangePropertyName = "LocalExchange";

        private const char SpaceChar = ' ';

        private readonly ChartProxy _chartProx;

        // Dialog members

        public FdsChartPropertyVM PropertyEditing { get; private set; }

        /// <summary>
        /// Offers every FdsChartPropertyIdType except NotAFormula.
        /// </summary>
        public IEnumerable<FdsChartPropertyIdType> IdTypes
        {
            get
            {
                return from FdsChartPropertyIdType labEnum in 
                       typeof(FdsChartPropertyIdType).EnumAsEnumerable<FdsChartPropertyIdType>()
                       where labEnum != FdsChartPropertyIdType.NotAFormula
                       select labEnum;
            }
        }

        public bool CanRename
        {
            get { return _canRename; }
        }

        // UI Bound members

        private readonly ObservableProperty<string> _formula;
        public string Formula
        {
            get { return _formula.Value; }
            // The value is kept as typed, so spaces stay and type-ahead is driven by the last
            // word still being typed. A null value throws in FindMatches.
            set { _formula.Value = value; FindMatches(); }
        }

        private readonly ObservableProperty<bool> _resolvingPreview;
        public bool ResolvingPreview
        {
            get { return _resolvingPreview.Value; }
            private set { _resolvingPreview.Value = value; }
        }

        private readonly ObservableProperty<string> _previewText;
        public string PreviewText
        {
            get { return _previewText.Value; }
            set { _previewText.Value = value; }
        }

        private readonly ObservableProperty<string> _name;
        public string Name
        {
            get { return _name.Value; }
            set { _name.Value = value; }
        }

        private readonly ObservableProperty<FdsChartPropertyIdType> _idType;
        public FdsChartPropertyIdType IdType
        {
            get { return _idType.Value; }
            set { _idType.Value = value; }
        }

        private FdsChartPropertyCategoryType _propertyType;
        public FdsChartPropertyCategoryType PropertyType
        {
            get { return _propertyType; }
        }

        private readonly ObservableProperty<IdentifierCollection> _custId;
        public IdentifierCollection CustomIds
        {
            get { return _custId.Value; }
            set { _custId.Value = value; }
        }

        public IEnumerable<string> IdentifierTypes { get; private set; }

        /// <summary>
        /// Bound in the constructor to the chart proxy's home exchange property rather than stored
        /// locally, and exposed read-only.
        /// </summary>
        private readonly BoundProperty<string> _localExchange;
        public string LocalExchange
        {
            get { return _localExchange.Value; }
        }

        /// <summary>
        /// Replaces the last space-separated word of the formula with the selected property's tag
        /// plus a trailing space, so the next word can be typed straight after it.
        /// </summary>
        public void IntelliReplaceFormula()
        {
            if (null == SelectedProperty)
                return;
            string newValue = SelectedProperty.NameAsTag + " ";
            // LastIndexOf returns -1 when there is no space, so lastSpaceIdx becomes 0 and the
            // whole formula is replaced. For "A B" the last space is at 1, so lastSpaceIdx is 2.
            int lastSpaceIdx = Formula.LastIndexOf(SpaceChar) + 1; //move past the space
            // The expression reduces to Substring(0, lastSpaceIdx); for "A B" this keeps "A " and
            // drops the partial word.
            string remainder = Formula.Substring(0, Formula.Length - (Formula.Length - lastSpaceIdx));
            // Assigning through the property runs FindMatches again. The new formula ends in a
            // space, so the last entry is empty and the match list is cleared.
            Formula = remainder + newValue;
        }

        private void FindMatches()
        {
            string[] splitWords = Formula.Split(new Char[] {SpaceChar});
            string lastEntry = splitWords.LastOrDefault();
            // A trailing space splits off an empty last entry, so matching stops as soon as a word
            // is finished. A word that does not begin with the tag start character gets no matches
            // either.
            if (String.IsNullOrEmpty(lastEntry) || lastEntry[0] != Util.TagStartChar)
            {
                MatchingProperties =
                    new ObservableCollection<FdsChartPropertyVM>();
            }
            else
            {
                // Both tag delimiters are trimmed from the word before the prefix lookup, so a
                // partly typed tag is matched by its bare name.
                MatchingProperties = new ObservableCollection<FdsChartPropertyVM>
                    (_propertyTree.GetPrefixMatches(
                    lastEntry.Trim(new[] { Util.TagStartChar, Util.TagEndChar })));
            }

            // SelectedProperty becomes null when there are no matches, which makes
            // IntelliReplaceFormula do nothing.
            SelectedProperty = MatchingProperties.FirstOrDefault();
        }

        private readonly ObservableProperty<ObservableCollection<FdsChartPropertyVM>>
            _matchingProperties;
        public ObservableCollection<FdsChartPropertyVM> MatchingProperties
        {
            get { return _matchingProperties.Value; }
            private set { _matchingProperties.Value = value; }
        }

        public FdsChartPropertyVM SelectedProperty { get; set; }

        /// <summary>
        /// Shows "..." and sets ResolvingPreview before the request is sent. The request uses the
        /// current Name, Formula, IdType and CustomIds.Current.
        /// </summary>
        public void RequestLabelPreview()
        {
            ResolvingPreview = true;
            PreviewText = "...";
            Task<string> resolveTask = _chartProx.ResolveNewPropertyAsync(Name, Formula, IdType, CustomIds.Current);
            // TaskContinuationOptions.OnlyOnRanToCompletion asks for OnLabelResolved only when the
            // task completes successfully; ResolvingPreview is cleared only there.
            Services.GetService<ICoordinator>().ContinueOnUI(resolveTask, OnLabelResolved, TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        private void OnLabelResolved(string resolvedLabel)
        {
            // Wraps the result in double quotes, so an empty resolution still shows visibly as "".
            PreviewText = "\"" + resolvedLabel + "\"";
            ResolvingPreview = false;
        }

        //Validation
        private readonly InputValidator _inputValidator = new InputValidator();
        private bool _canRename = true;

        /// <summary>
        /// Requires no validation error in the InputValidator and a non-empty Formula and Name.
        /// </summary>
        private bool AllEntriesValid()
        {
            return Error == string.Empty &&
                   !string.IsNullOrEmpty(Formula) && 
                   !string.IsNullOrEmpty(Name);
        }

        /// <summary>
        /// OK is allowed only for new labels or for Template and User properties. BelreVo and
        /// Series properties get a footer message and stay disabled.
        /// </summary>
        private void SetCanOkStatus()
        {
            // A new label (PropertyEditing null) passes the category test, so for new labels OK
            // depends only on AllEntriesValid.
            OkEnabled = AllEntriesValid() && ((null == PropertyEditing) ||
                                              PropertyEditing.CategoryType == FdsChartPropertyCategoryType.Template ||
                                              PropertyEditing.CategoryType == FdsChartPropertyCategoryType.User);

            if (null != PropertyEditing)
            {
                if (PropertyEditing.CategoryType == FdsChartPropertyCategoryType.BelreVo ||
                    PropertyEditing.CategoryType == FdsChartPropertyCategoryType.Series)
                {
                    DialogFooterError = "Cannot modify BelreVo or Series properties.";
                }

                // Runs after the assignment above and can turn OK off again for a Template
                // property that has a reserved name.
                if (PropertyEditing.CategoryType == FdsChartPropertyCategoryType.Template &&
                    !UserFdsChartPropertyCategory.IsValidName(Name))
                {
                    DialogFooterError = "Cannot modify template properties with reserved names.";
                    OkEnabled = false;
                }
            }
        }

        /// <summary>
        /// Recomputes OK state and footer text on every column query before returning that column's
        /// error, so the OK button follows each validation pass.
        /// </summary>
        public string this[string columnName]
        {
            get
            {
                SetCanOkStatus();
                return _inputValidator[columnName];
            }
        }

        public string Error
        {
            get { return _inputValidator.Error; }
        }

        private string ValidateFormula()
        {
            return string.Empty;
        }

        /// <summary>
        /// Checks run in order and only the first failure is reported: the split character, then a
        /// duplicate name, then a reserved prefix. When renaming is not allowed, Name is not
        /// validated at all.
        /// </summary>
        private string ValidateName()
        {
            if (!CanRename)
            {
                return string.Empty;
            }

            String error = string.Empty;
            FdsChartPropertyVM value = null;

            // The split character is rejected because UserLabelFileParser uses it to separate
            // fields.
            if (Name.Contains(UserLabelFileParser.SplitChar))
            {
                error = "Name contains invalid character " + UserLabelFileParser.SplitChar;
            }
            else if (!string.IsNullOrEmpty(Name) && _propertyTree.TryGetValue(Name, ref value))
            {
                // A name found in the tree is a conflict unless it is the same instance being
                // edited, so keeping an existing property's own name is allowed.
                if (null == PropertyEditing || !ReferenceEquals(PropertyEditing, value))
                {
                    error = "Another property with that name already exists";
                }
            }
            else if (!UserFdsChartPropertyCategory.IsValidName(Name))
            {
                error = "The prefixes IC_*, FDS*, SERIES_*, USER_* and P#_*\nare reserved for BelreVo provided properties.";
            }
            return error;
        }

        /// <summary>
        /// Keyed by property name; it serves the exact-name duplicate check in ValidateName and the
        /// prefix search in FindMatches.
        /// </summary>
        private TernarySearchTree<FdsChartPropertyVM> _propertyTree;

        public LabelEditorViewModel(FdsChartPropertyVM toEdit, bool canRename,
                                    ChartProxy chartProx,
                                    IEnumerable<FdsChartPropertyVM> typeAheadSource,
                                    IServiceProvider services) : base(services)
        {
            // The observable properties are created first because the setters below, Formula in
            // particular, write through them.
            _formula = CreateProperty<string>("Formula", string.Empty);
            _previewText = CreateProperty<string>("PreviewText", String.Empty);
            _name = CreateProperty<string>("Name", String.Empty);
            _idType = CreateProperty<FdsChartPropertyIdType>("IdType", FdsChartPropertyIdType.PrimaryId);
            _matchingProperties = CreateProperty<ObservableCollection<FdsChartPropertyVM>>("MatchingProperties", new ObservableCollection<FdsChartPropertyVM>());
            _custId = CreateProperty<IdentifierCollection>("CustomId",IdentifierCollection.Empty);
            _resolvingPreview = CreateProperty<bool>("ResolvingPreview");

            PropertyEditing = toEdit;
            _chartProx = chartProx;
            _propertyType = FdsChartPropertyCategoryType.User;
            // The binding is made against the chart proxy using the chart's HomeExchange property
            // name.
            _localExchange = BindProperty<string>(LocalExchangePropertyName, chartProx, ICS_Chart.HomeExchangePropertyName);
            IdentifierTypes = chartProx.ChartTypeBehavior.PrimaryIdentifierTypes;

            Title = "Label Editor";
            Width = 300;
            Height = 330;

            // The tree is filled before Formula is assigned from PropertyEditing, because that
            // assignment runs FindMatches, which can query the tree.
            _propertyTree = new TernarySearchTree<FdsChartPropertyVM>(false);
            foreach (FdsChartPropertyVM prop in typeAheadSource)
            {
                _propertyTree.Insert(prop.Name, prop);
            }

            // Copies the edited property's values into the dialog. _propertyType is taken from the
            // property here, which the rename rule just after this block depends on.
            if (null != PropertyEditing)
            {
                IdType = PropertyEditing.IDType;
                Name = PropertyEditing.Name;
                _propertyType = PropertyEditing.CategoryType;
                Formula = PropertyEditing.Formula;
                CustomIds = IdentifierCollection.Single(PropertyEditing.CustomId);
            }
            //Don't allow renaming for any dialog really, and definitely not for static properties.
            _canRename = canRename && PropertyType == FdsChartPropertyCategoryType.User;

            // Registers the validators by field name; the IDataErrorInfo indexer looks them up by
            // the same names.
            _inputValidator.RegisterValidationField("Name", ValidateName);
            _inputValidator.RegisterValidationField("Formula", ValidateFormula);

            //Initial test
            ValidateFormula();
            ValidateName();
        }
    }
}
