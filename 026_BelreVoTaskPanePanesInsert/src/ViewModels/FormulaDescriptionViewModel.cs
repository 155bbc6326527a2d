using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Text;
using System.Windows.Input;
using BelreVo.TaskPane.FuelService.Models;
using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    /// <summary>
    /// Builds a source line and, for custom formulas, title and value pairs parsed from the full
    /// description. It is built once, so it reflects the formula as it was at construction.
    /// </summary>
    public class FormulaDescriptionViewModel
    {
        #region Standard Service Items
        private readonly Formula _formula;
        #endregion

        public FormulaDescriptionViewModel(Formula formula)
        {
            _formula = formula;

            // Build the standard variables (common to rich and flat descriptions)
            _definitions = new ObservableCollection<DefinitionPair>();
            // The source must be set up before ToString and the parsing step, which read _source
            // and _definitions.
            AddSourceToDefinitions();
            _flatDescription = _formula.FullDescription;

            // Check if we can parse the description into a rich format.  At this point in time we only want to do 
            // this for custom formulas.
            if (_formula.IsCustom)
            {
                _hasRichDescription = true;
                ParseCustomDescription();
            }
            else
            {
                _hasRichDescription = false;
                _calculation = new DefinitionPair();
            }
        }

        /// <summary>
        /// Builds a DefinitionPair for the source of the forumla and adds it to the definitions list.
        /// </summary>
        private void AddSourceToDefinitions()
        {
            string sourceTitle = "";
            string sourceValue = "";

            if (_formula.Sources != null && _formula.Sources.Count > 0)
            {
                sourceTitle = Properties.Resources.FormulaDefinitionSource;

                StringBuilder sb = new StringBuilder();
                foreach (string foo in _formula.Sources)
                {
                    sb.AppendFormat("{0}, ", foo);
                }
                // Removes the trailing ", " added after the last source; example: "A, B, " becomes
                // "A, B". Sources is non-empty here, so the builder always holds at least two
                // characters.
                sourceValue = sb.Remove(sb.Length - 2, 2).ToString();
            }

            // With no sources, title and value are empty, so the pair reports IsEmpty and ToString
            // skips it; an empty pair is still added to Definitions.
            _source = new DefinitionPair(sourceTitle, sourceValue);
            _definitions.Add(new DefinitionPair(sourceTitle, sourceValue));
        }

        /// <summary>
        /// Parses the flatDescription for pairs of "[Title]:[Value]\n" as well as the ends with a "Calculation". 
        /// These are built into DefinitionPairs and added to the _definitions and _calculation variables.
        /// </summary>
        private void ParseCustomDescription()
        {
            string name = "Calculation:";
            // LastIndexOf is used so that only the final "Calculation:" section is treated as the
            // calculation; everything before it is split into lines.
            int start = _flatDescription != null ? _flatDescription.LastIndexOf(name) : -1;
            if (start == -1)
            {
                _calculation = new DefinitionPair();
                return;
            }

            // Example: "Unit: USD\nCalculation: a+b" gives calculation value "a+b" and a
            // definition pair "Unit:" / "USD".
            string value = _flatDescription.Substring(start + name.Length).Trim();
            string remainingDescription = _flatDescription.Substring(0, start);

            _calculation = new DefinitionPair(name, value);

            foreach (string s in remainingDescription.Substring(0, start).Split(new[] { "\n" }, StringSplitOptions.RemoveEmptyEntries))
            {
                int endOfName = s.IndexOf(":");
                if (endOfName == -1) continue;  // Keep going even if one of them don't have a ":"
                // The title keeps its trailing colon, and only the first colon splits, so values
                // may themselves contain colons.
                name = s.Substring(0, endOfName + 1);
                value = s.Substring(endOfName + 1).Trim();

                _definitions.Add(new DefinitionPair(name, value));
            }
        }

        /// <summary>
        /// This method works the same independently of whether we're using the rich or flat description.
        ///
        /// Note caching the value since for loops will hit now hit it many more times than they did before.
        /// </summary>
        private string _toStringValue;

        /// <summary>
        /// This hides object.ToString rather than overriding it. A result that comes out empty is
        /// not cached and is rebuilt on each call.
        /// </summary>
        public string ToString()
        {
            if (!string.IsNullOrEmpty(_toStringValue)) return _toStringValue;

            StringBuilder sb = new StringBuilder();

            if (!_source.IsEmpty) { sb.AppendLine(_source.ToString()); }
            if (!string.IsNullOrEmpty(_flatDescription)) { sb.Append(_flatDescription); }

            _toStringValue = sb.ToString();
            return _toStringValue;
        }

        #region Variables

        private DefinitionPair _source;

        private readonly string _flatDescription;

        private bool _hasRichDescription;

        public bool HasRichDescription => _hasRichDescription;

        private readonly ObservableCollection<DefinitionPair> _definitions;

        public ObservableCollection<DefinitionPair> Definitions => _definitions;

        public string FlatDescription => _flatDescription;

        private DefinitionPair _calculation;

        public DefinitionPair Calculation => _calculation;

        #endregion

        #region Linked Functionality
        public List<Formula.DescriptionSegment> DescriptionSegments => _formula.DescriptionSegments;
        public bool HasDescriptionSegments => DescriptionSegments != null && DescriptionSegments.Count > 0;

        /// <summary>
        /// If there descriptions are present then we want to view them
        /// </summary>
        public bool ShouldShowDescriptionSegments => !HasRichDescription && HasDescriptionSegments;

        /// <summary>
        /// If there aren't any description segments then we want to show the flat description as usual.
        /// </summary>
        public bool ShouldShowFlatDescription => !HasRichDescription && !HasDescriptionSegments;

        private ICommand _launchOnlineAssistantCommand;
        public ICommand LaunchOnlineAssistantCommand => _launchOnlineAssistantCommand ?? (_launchOnlineAssistantCommand = DescriptionSegmentHelper.CreateLaunchOnlineAssistantCommand());

        #endregion
    }

    public class DefinitionPair
    {
        private readonly string _title;
        public string Title => _title;

        private readonly string _value;
        public string Value => _value;

        /// <summary>
        /// A pair counts as empty when either its title or its value is missing.
        /// </summary>
        public bool IsEmpty => String.IsNullOrEmpty(Title) || String.IsNullOrEmpty(Value);

        public DefinitionPair(string title = "", string value = "")
        {
            _title = title;
            _value = value;
        }

        public string ToString()
        {
            // The title and value are joined with no separator, since the title already ends with
            // its own punctuation.
            return _title + _value;
        }
    }
}
