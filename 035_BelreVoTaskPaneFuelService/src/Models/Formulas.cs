/*
 * Plain data models for formulas, their arguments and shortcuts, data sources, filters and
 * post-processing settings, plus a few small helpers. A Formula keeps its arguments in a
 * dictionary, and SetupArgumentIds copies each key into that Argument's ID, so it has to run once
 * the dictionary is filled and before anything reads Argument.ID. Sources form a tree: SourceList
 * owns a root Source named "All Sources", and its Sources property is that root's SubSources list.
 * Constructors give empty collections, "" strings and a few true flags; properties that no
 * constructor sets stay null or false until assigned.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.TaskPane.FuelService.Models
{
    public class FormulaInfo
    {
        public string Name { get; set; }
        public string Description { get; set; }
        public string FullDescription { get; set; }
        public bool HasInfo { get; set; }

        /// <summary>
        /// Reuses the nested Formula.DescriptionSegment type, so these segments have the same
        /// Type/Text/PageId shape as Formula.DescriptionSegments.
        /// </summary>
        public List<Formula.DescriptionSegment> DescriptionSegments { get; set; }
    }

    public class FormulaCommand
    {
        public string Action { get; set; }
        public string ArgumentID { get; set; }
        public string Value { get; set; }
    }

    public class ParsedFormula
    {
        /// <summary>
        /// Validity is not stored but derived: a formula is valid exactly when WhyInvalid is null
        /// or "", so setting any non-empty reason makes it invalid and clearing the reason makes it
        /// valid again.
        /// </summary>
        public bool IsValid
        {
            get
            {
                return string.IsNullOrEmpty(WhyInvalid);
            }
        }

        public bool IsHidden { get; set; }
        public string WhyInvalid { get; set; }
        /// <summary>
        /// There is no constructor, so ParameterList and CommandList are null until assigned, and
        /// readers cannot assume an empty list.
        /// </summary>
        public List<Parameter> ParameterList { get; set; }
        public List<FormulaCommand> CommandList { get; set; }
        public string FormName { get; set; }
        public bool VerifyOutputAgainstInput { get; set; }
    }

    public class Parameter
    {
        public string OriginalValue { get; set; }
        public string ProcessedValue { get; set; }
    }

    public class FormulaListResults
    {
        /// <summary>
        /// Complete starts true and Formulas starts empty; CategoryTree, PreemptiveArgs and
        /// SuggestedMatch are not initialised and stay null until set.
        /// </summary>
        public FormulaListResults()
        {
            Formulas = new List<Formula>();
            Complete = true;
        }

        public List<Formula> Formulas { get; set; }
        public bool Complete { get; set; }
        public List<FormulaCategoryInfo> CategoryTree { get; set; }
        public List<PreemptiveGetFormula> PreemptiveArgs { get; set; }
        public string SuggestedMatch { get; set; }
        public bool WasSuggestionSearched { get; set; }
        public bool WasSuggestionAllSourcesSearched { get; set; }
    }

    public class InsertTabInfo
    {
        /// <summary>
        /// Sources and ScreeningSources are lists of SourceEntry, each entry carrying its own
        /// Level, while SourceList below holds a Source tree; nothing here keeps the two forms in
        /// step.
        /// </summary>
        public List<SourceEntry> Sources { get; set; }
        public List<SourceEntry> ScreeningSources { get; set; }
        public Dictionary<string, string> SourceDescriptions { get; set; }
        public SourceList SourceList { get; set; }
        public List<string> WrapperCategories { get; set; }
        public List<string> ScreeningWrapperCategories { get; set; }
        public string CompanyNameCode { get; set; }
        public string IdLookupTypeArgs { get; set; }
        public Dictionary<string, string> IdLookupArgs { get; set; }
        public List<string> PrepopulateInvalidFqlCodes { get; set; }
        public List<string> PrepopulateValidFqlCodes { get; set; }
        public List<string> ScreeningPercentCodes { get; set; }
        public List<string> SkipOnEditCodes { get; set; }

        public bool FqlSupportsCustomFormulas { get; set; }
        public bool RtpOnlyInOffice { get; set; }
        public string QuickPortfolioSyvarel { get; set; }
        public bool HideQuickPortfolio { get; set; }
        public string SaveAsPortfolioUrl201610 { get; set; }
        public string FormulaBuilderSyvarelUrl { get; set; }
    }

    public class PostProcessingInfo
    {
        /// <summary>
        /// Every string starts as "" rather than null, so prefix, suffix and wrapper values can be
        /// concatenated even when never set; NameOnly, Merge and the other flags start false.
        /// </summary>
        public PostProcessingInfo()
        {
            Arguments = new List<string>();
            Prefix = "";
            Suffix = "";
            WrapperPrefix = "";
            WrapperSuffix = "";
            MergeDelimeter = "";
        }
        public List<string> Arguments { get; set; } // these arguments are the ones that postprocessing should be done on, empty for all
        public bool NameOnly { get; set; } // only show names for the arguments included here
        public string Prefix { get; set; } // What to prepend to the front of the output argument
        public string Suffix { get; set; } // What to append to the end of the output argument
        public string WrapperPrefix { get; set; } // What to append to the front of the full formula output, after other processing is done
        public string WrapperSuffix { get; set; } // What to append to the end of the full formula output, after other processing is done
        public bool NoWrapperOnEmptyResult { get; set; } // Applies wrapper only if result is not empty
        public bool TrimDoubleQuotes { get; set; } // Remove the double quote from the output argument
        public bool IgnoreBlankOutput { get; set; } // Should the prefix/suffix not applied to empty output?
        public bool Merge { get; set; } // Should multiple arguments be merged using the delimiter, and have the prefix/suffix applied to the whole?
        /// <summary>
        /// Used together with Merge and starts as the empty string.
        /// </summary>
        public string MergeDelimeter { get; set; }
    }

    public class SourceEntry
    {
        public string Name { get; set; }
        public int Level { get; set; }
        public string Description { get; set; }
        /// <summary>
        /// Defaults to false, so an entry is checked unless Unchecked is set.
        /// </summary>
        public bool Unchecked { get; set; }
    }

    public class MasterSlaveInfo
    {
        public MasterSlaveInfo()
        {
            // Masters starts as an empty list, while Slave has no default and stays null until
            // assigned.
            Masters = new List<string>();
        }
        public string Slave { get; set; }
        public List<string> Masters { get; set; }
    }

    public class Argument
    {
        /// <summary>
        /// HasCombo, CanCellReference and CanSetValueWithSearchKey start true, unlike every other
        /// bool here, so a new argument allows all three until they are turned off; Values starts
        /// empty while LookupDialogOptions stays null.
        /// </summary>
        public Argument()
        {
            Values = new List<EnumValue>();
            HasCombo = true;
            CanCellReference = true;
            CanSetValueWithSearchKey = true;
        }

        /// <summary>
        /// For arguments held in Formula.Arguments, Formula.SetupArgumentIds overwrites this with
        /// the dictionary key.
        /// </summary>
        public string ID { get; set; }
        public string ValueCacheKey { get; set; }

        public string Label { get; set; }
        public string Type { get; set; }
        public bool HasEnumValues { get; set; }
        public List<EnumValue> Values { get; set; }
        public string DefaultValue { get; set; }
        public int DefaultIndex { get; set; }
        public bool AllowCustom { get; set; }

        public string EnabledOn { get; set; }
        public string VisibleOn { get; set; }

        public string ButtonText { get; set; }

        public string VariableArgCheckBoxTitle { get; set; }
        public string VariableArgDelimiterString { get; set; }
        public string VariableArgSecondaryLabel { get; set; }
        public bool HasVariableArgCheckBox { get; set; }
        public bool IsMultiVariableArg { get; set; }
        public string VariableArgMultiPromptTitle { get; set; }
        public bool HasVariableArgLookup { get; set; }
        public bool HasVariableArgFunction { get; set; }
        public bool DoNotShowArgWithDefaultValue { get; set; }
        public bool HasCombo { get; set; }
        public bool CanCellReference { get; set; } //can cell reference
        public bool CanSetValueWithSearchKey { get; set; }

        public string TooltipText { get; set; }
        public bool AppendToFormulaName { get; set; }
        public bool AppendAfterParenthesis { get; set; }
        /// <summary>
        /// Min and Max are integers while Step is a double, so a fractional step within integer
        /// bounds can be expressed.
        /// </summary>
        public int Min { get; set; }
        public int Max { get; set; }
        public double Step { get; set; }
        public int IncrementingOffset { get; set; }

        public bool CanBeMergedIntoComposite { get; set; }
        public string MergeIntoCompositeKey { get; set; }
        public bool MergeIntoCompositeValueCheck { get; set; }

        public string LookupDialogType { get; set; }
        public Dictionary<string, string> LookupDialogOptions { get; set; }
        public string LookupDialogUrl { get; set; }
    }

    public class EnumValue
    {
        /// <summary>
        /// All strings start as "" so none is null on a fresh value; NoPaste is not set and keeps
        /// its false default.
        /// </summary>
        public EnumValue()
        {
            Display = "";
            Output = "";
            VisibleOn = "";
            MasterValue = "";
            IsFqlCode = false;
            ToolTip = "";
        }
        public string Display { get; set; }
        public string Output { get; set; }
        public string VisibleOn { get; set; }
        public string MasterValue { get; set; }
        public bool NoPaste { get; set; }
        public bool IsFqlCode { get; set; }
        public string ToolTip { get; set; }
    }

    public class Filters
    {
        /// <summary>
        /// Each Filters gets two separate SourceList objects, each with its own "All Sources" root,
        /// so the regular and screening trees share no nodes; the three favourite and recommended
        /// flags start false.
        /// </summary>
        public Filters()
        {
            BelreVoRecommended = false;
            PersonalFavorite = false;
            ClientFavorite = false;
            SourceList = new SourceList();
            ScreeningSourceList = new SourceList();
        }

        public bool BelreVoRecommended { get; set; }
        public bool PersonalFavorite { get; set; }
        public bool ClientFavorite { get; set; }
        public SourceList SourceList { get; set; }
        public SourceList ScreeningSourceList { get; set; }
    }

    public class Formula
    {
        /// <summary>
        /// Every collection starts empty and ArgumentDelimiter starts as ","; Loaded starts false,
        /// and string properties such as Name and DefinitionHtml, as well as DescriptionSegments,
        /// stay null until set.
        /// </summary>
        public Formula()
        {
            OutputOrder = new List<string>();
            DisplayOrder = new List<string>();
            Arguments = new Dictionary<string, Argument>();
            Sources = new List<string>();
            SourceTypes = new List<string>();
            Categories = new List<FormulaCategory>();
            MasterSlaveInfoList = new List<MasterSlaveInfo>();
            PostProcessingInfoList = new List<PostProcessingInfo>();
            ForceRefreshArguments = new List<string>();
            ScreeningEquivalenceArguments = new List<string>();
            Shortcuts = new List<Shortcut>();
            AlternateNames = new List<string>();
            Loaded = false;
            ArgumentDelimiter = ",";
        }

        public bool IsScreening { get; set; }
        public bool Loaded { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public string DataType { get; set; }
        public bool NoSymbol { get; set; }
        public List<string> Sources { get; set; }
        public List<string> SourceTypes { get; set; }
        public List<FormulaCategory> Categories { get; set; }
        public bool SkipOnMultiSelection { get; set; }
        public string Frequency { get; set; }
        public bool BelrevoRecommended { get; set; }
        public bool PersonalFavorite { get; set; }
        public bool ClientFavorite { get; set; }
        public string Equivalence { get; set; }
        public bool IsEditable { get; set; }
        public bool IsCustom { get; set; }
        public string CustomDate { get; set; }
        public string CustomCategory { get; set; }
        public string CustomHeading { get; set; }
        public string CustomLongDescription { get; set; }
        public string CustomAnalyst { get; set; }
        public string RelativeType { get; set; }
        public string ExcelFormat { get; set; }
        public List<Shortcut> Shortcuts { get; set; }
        public List<string> OutputOrder { get; set; }
        public List<string> DisplayOrder { get; set; }
        public Dictionary<string, Argument> Arguments { get; set; }

        /// <summary>
        /// Writes each dictionary key into its Argument's ID, so for Arguments = { "start": a } it
        /// sets a.ID = "start"; running it again rewrites every ID from the current keys.
        /// </summary>
        public void SetupArgumentIds()
        {
            // The constructor fills Arguments, but its public setter allows null, in which case
            // nothing is done.
            if (Arguments != null)
            {
                foreach (KeyValuePair<string, Argument> arg in Arguments)
                {
                    arg.Value.ID = arg.Key;
                }
            }
        }

        public List<MasterSlaveInfo> MasterSlaveInfoList { get; set; }
        public List<PostProcessingInfo> PostProcessingInfoList { get; set; }
        public List<string> ForceRefreshArguments { get; set; }
        public List<string> AlternateNames { get; set; }
        public List<string> ScreeningEquivalenceArguments { get; set; }
        public string ArgumentDelimiter { get; set; }

        public string FullDescription { get; set; }
        public string DefinitionHtml { get; set; }
        public string DefinitionUrl { get; set; }
        public List<DescriptionSegment> DescriptionSegments { get; set; }
        public string FormulaInfoSyvarelUrl { get; set; }

        public class ShortcutArgument
        {
            /// <summary>
            /// All three strings start as "", so a shortcut argument never has a null ID or value
            /// unless one is assigned.
            /// </summary>
            public ShortcutArgument()
            {
                ID = "";
                DisplayValue = "";
                OutputValue = "";
            }

            public string ID { get; set; }
            public string DisplayValue { get; set; }
            public string OutputValue { get; set; }
        }

        public class Shortcut
        {
            public Shortcut()
            {
                // Arguments starts empty while Description stays null until set.
                Arguments = new List<ShortcutArgument>();
            }

            public string Description { get; set; }
            public List<ShortcutArgument> Arguments { get; set; }
        }

        public class DescriptionSegment
        {
            public string Type { get; set; } // "text" or "link"
            public string Text { get; set; }
            public int PageId { get; set; } // only if a link
        }
    }

    /// <summary>
    /// A recursive category tree whose Formulas holds strings, not Formula objects; with no
    /// constructor, both lists are null until assigned, including on leaf categories.
    /// </summary>
    public class FormulaCategoryInfo
    {
        public string Name { get; set; }
        public List<string> Formulas { get; set; }
        public List<FormulaCategoryInfo> SubCategories { get; set; }
    }

    public class Source
    {
        /// <summary>
        /// Enabled is a nullable bool set to true here, so null is possible only when assigned;
        /// Parent is left null, and adding a source to SubSources does not set that child's Parent.
        /// </summary>
        public Source()
        {
            SubSources = new List<Source>();
            Enabled = true;
        }

        public string Name { get; set; }
        public string Description { get; set; }
        public bool? Enabled { get; set; }
        public Source Parent { get; set; }
        public List<Source> SubSources { get; set; }
        public bool IsFql { get; set; }

        /// <summary>
        /// Sets this node's flag first, then visits each child depth-first, so on All Sources → A →
        /// A1 calling it with true marks all three; the recursion goes as deep as the tree.
        /// </summary>
        public void RecursivelySetIsFql(bool value)
        {
            IsFql = value;
            foreach (var source in SubSources)
            {
                source.RecursivelySetIsFql(value);
            }
        }

        public bool IsScreening { get; set; }

        /// <summary>
        /// Same depth-first walk as RecursivelySetIsFql, but for the IsScreening flag, so a subtree
        /// can be marked as screening in one call.
        /// </summary>
        public void RecursivelySetIsScreening(bool value)
        {
            IsScreening = value;
            foreach (var source in SubSources)
            {
                source.RecursivelySetIsScreening(value);
            }
        }
    }

    public class SourceList
    {
        public SourceList()
        {
            // The root is a normal Source, so it also starts with Enabled true and an empty
            // SubSources list.
            AllSources = new Source()
            {
                Parent = null,
                Name = "All Sources"
            };
        }

        public Source AllSources { get; set; }

        /// <summary>
        /// A pass-through to the root: the getter returns the root's live list, so adding to it
        /// changes the tree, and the setter replaces the root's list reference; neither sets Parent
        /// on the top-level sources.
        /// </summary>
        public List<Source> Sources
        {
            get
            {
                return AllSources.SubSources;
            }
            set
            {
                AllSources.SubSources = value;
            }
        }
    }

    public class CellReferenceValue
    {
        public CellReferenceValue(string value, string display)
        {
            Value = value;
            Display = display;
        }

        /// <summary>
        /// Uses the same string for both fields, so a call with "A1" gives Value "A1" and Display
        /// "A1".
        /// </summary>
        public CellReferenceValue(string value) : this(value, value) { }

        public string Value { get; set; }
        public string Display { get; set; }
    }
}
