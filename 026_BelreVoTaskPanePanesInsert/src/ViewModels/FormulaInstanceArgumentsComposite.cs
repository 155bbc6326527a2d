/*
 * Combines the arguments of several selected formula instances into one set shown in the UI.
 * SetupDisplayArguments groups mergeable arguments by their merge key. It keeps a group only if
 * the group gathered as many arguments as there are formulas, and makes the first argument of each
 * kept group its representative in DisplayArguments. When a representative's value changes, the
 * handler copies the choice into the other arguments of its group, so one edit applies to every
 * formula. The representatives' event subscriptions are released before each rebuild and on
 * Dispose.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    public class FormulaInstanceArgumentsComposite : IArgumentContainer, IDisposable
    {
        private FormulaInstanceSelection _formulas;

        /// <summary>
        /// Definition names of the selected formulas in selection order, built anew on each read.
        /// </summary>
        public List<string> Names
        {
            get
            {
                var names = new List<string>();
                foreach (var formula in _formulas)
                {
                    names.Add(formula.Definition.Name);
                }
                return names;
            }
        }

        public FormulaInstanceArgumentsComposite(
            FormulaInstanceSelection formulaInstanceViewModels
            )
        {
            _formulas = formulaInstanceViewModels;
            DisplayArguments = new ObservableCollection<ArgumentInstanceViewModel>();
            SetupDisplayArguments();
        }

        /// <summary>
        /// Maps each representative to the other arguments of its group; only representatives are
        /// subscribed to CurrentValueChanged.
        /// </summary>
        private Dictionary<ArgumentInstanceViewModel, List<ArgumentInstanceViewModel>> _argumentRepresentatives = new Dictionary<ArgumentInstanceViewModel, List<ArgumentInstanceViewModel>>();
        /// <summary>
        /// Identifies arguments that are the same or equivalent across multiple formulas (usually
        /// after the user has selected multiple formulas). Adds to _argumentRepresentatives
        /// (the first argument is chosen as the representative; it will show up in the UI)
        /// </summary>
        private void SetupDisplayArguments()
        {
            // Maps a merge key to the arguments accepted under it so far; the first accepted
            // argument sets the value and the value list that later ones must match.
            var dictionary = new Dictionary<string, List<ArgumentInstanceViewModel>>();
            // Unsubscribes and forgets earlier representatives, so a rebuild does not leave
            // duplicate handlers behind.
            CleanupArgumentRepresentatives();
            foreach (var formula in _formulas)
            {
                foreach (var argument in formula.DisplayArguments)
                {
                    if (argument.Definition.CanBeMergedIntoComposite)
                    {
                        string key = argument.Definition.MergeIntoCompositeKey;
                        if (!String.IsNullOrEmpty(key))
                        {
                            // The first argument seen for a key opens the group without checks;
                            // later ones must match its current value.
                            if (!dictionary.ContainsKey(key))
                                dictionary[key] = new List<ArgumentInstanceViewModel>();
                            else
                            {
                                if (dictionary[key].Count > 0)
                                {
                                    if (dictionary[key][0].CurrentValue != argument.CurrentValue)
                                        continue;
                                }
                                // Arguments that need the value check must also offer the same
                                // number of choices, with the same display text at each position.
                                if (argument.Definition.CanMergeIntoCompositeOnlyWithValueCheck)
                                {
                                    if (dictionary[key][0].Definition.Values.Count != argument.Definition.Values.Count)
                                        continue;
                                    bool checkPassed = true;
                                    for (int i = 0; i < dictionary[key][0].Definition.Values.Count; i++)
                                    {
                                        if (dictionary[key][0].Definition.Values[i].Display != argument.Definition.Values[i].Display)
                                        {
                                            checkPassed = false;
                                            break;
                                        }
                                    }
                                    // A rejected argument is simply skipped, which leaves its
                                    // group one short.
                                    if (!checkPassed)
                                        continue;
                                }
                            }                            
                            dictionary[key].Add(argument);
                        }
                    }
                }                
            }
            // Remove non-representative arguments
            foreach (var key in new List<string>(dictionary.Keys))
            {
                // Example: three formulas each have a period argument, two set to one value and
                // one to another, which leaves a group of two. Since 2 is not 3, the key is
                // dropped and no merged argument is shown for it.
                if (dictionary[key].Count != _formulas.Count)
                {
                    dictionary.Remove(key);
                }
            }
            // Setup the representative (the first selectable argument for which we show in UI)
            // NOTE - ProX will still receive all arguments even if they are hidden
            foreach (var list in dictionary.Values)
            {
                // Only the representative is subscribed; the rest of its group follow it through
                // the handler.
                list[0].CurrentValueChanged += FormulaInstanceArgumentsComposite_CurrentValueChanged;
                _argumentRepresentatives[list[0]] = new List<ArgumentInstanceViewModel>();
                for (int argIdx = 1; argIdx < list.Count; argIdx++)
                {
                    _argumentRepresentatives[list[0]].Add(list[argIdx]);
                }
            }

            // Setup displayArguments
            var displayList = new ObservableCollection<ArgumentInstanceViewModel>();
            foreach (var argument in _argumentRepresentatives.Keys)
            {
                displayList.Add(argument);
            }
            // The existing collection is cleared and refilled rather than replaced, so views bound
            // to it see the change.
            DisplayArguments.Clear();
            foreach (var displayArgument in displayList)
            {
                DisplayArguments.Add(displayArgument);
            }
        }

        private void FormulaInstanceArgumentsComposite_CurrentValueChanged(object sender, EventArgs e)
        {
            ArgumentInstanceViewModel avm = sender as ArgumentInstanceViewModel;
            if (avm == null)
            {
                return;
            }
            // Changes from arguments that are not current representatives are ignored.
            if (!_argumentRepresentatives.ContainsKey(avm))
            {
                return;
            }

            // Followers are not keys in _argumentRepresentatives, so any change event they raise
            // back into this handler returns at the check above.
            foreach (var otherAvm in _argumentRepresentatives[avm])
            {
                // Try finding a similar choice by value in the other options
                // instead of finding it by output value
                if (!otherAvm.SelectByDisplayValue(avm.CurrentValue)
                    && !otherAvm.SelectByOutputValue(avm.CurrentOutput))
                {
                    // If all fails, and it is a reference type, take it's value (reference arg types do not seem
                    // to have output values at this time)
                    if (avm.IsReference)
                    {
                        otherAvm.CurrentValue = avm.CurrentValue;
                    }
                    // ... and if it is a nominal type, take it's output (which is designed to be mostly ID for nominal types)
                    else
                    {
                        otherAvm.CurrentValue = avm.CurrentOutput;
                    }
                }
            }
        }

        public ObservableCollection<ArgumentInstanceViewModel> DisplayArguments { get; private set; }

        public bool HasArguments
        {
            // True when at least one merged argument is shown; arguments that could not be merged
            // do not count.
            get { return DisplayArguments.Any(); }
        }

        /// <summary>
        /// Resets every formula to its defaults, then rebuilds the groups, since the reset may
        /// change which arguments now share a value.
        /// </summary>
        public void UseDefaultArguments()
        {
            foreach (var formula in _formulas)
            {
                formula.UseDefaultArguments();
            }
            SetupDisplayArguments();
        }

        /// <summary>
        /// True only when every formula is hidden; an empty selection counts as hidden.
        /// </summary>
        public bool IsHidden
        {
            get
            {
                foreach (var formula in _formulas)
                {
                    if (!formula.IsHidden)
                    {
                        return false;
                    }
                }
                return true;
            }
        }

        /// <summary>
        /// True when any formula is editable; false for an empty selection.
        /// </summary>
        public bool IsEditable
        {
            get
            {
                foreach (var formula in _formulas)
                {
                    if (formula.IsEditable)
                    {
                        return true;
                    }
                }
                return false;
            }
        }

        private void CleanupArgumentRepresentatives()
        {
            if (_argumentRepresentatives == null) { return; }
            foreach (var argument in _argumentRepresentatives.Keys)
            {
                argument.CurrentValueChanged -= FormulaInstanceArgumentsComposite_CurrentValueChanged;
            }
            _argumentRepresentatives.Clear();
        }

        public void Dispose()
        {
            CleanupArgumentRepresentatives();
        }
        public bool DisposeWhenDone
        {
            get
            {
                return true;
            }
        }
    }
}
