/*
 * Lookless search control whose state lives entirely in dependency properties. It holds the search
 * term, the match-case and whole-word options, commands for running a search and stepping to the
 * next or previous match, an active flag, a result message and an options-popup flag. It has no
 * behaviour of its own, so values change only through bindings or direct assignment by other code.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Threading;
using BelreVo.SDM.WPF.ViewModels.Document;
using SDMUtilities.Utilities;
using System.Windows.Input;
using SDMUtilities.Models;

namespace BelreVo.SDM.WPF.Controls.Search
{
    public class DocumentSearchControl : Control
    {

        /// <summary>
        /// Each registered name matches its CLR property name, which XAML bindings and styles rely
        /// on; renaming one side alone breaks them.
        /// </summary>
        public static readonly DependencyProperty SearchNextCommandProperty = DependencyProperty.Register("SearchNextCommand", typeof(ICommand), typeof(DocumentSearchControl), new PropertyMetadata(null));
        public static readonly DependencyProperty SearchPrevCommandProperty = DependencyProperty.Register("SearchPrevCommand", typeof(ICommand), typeof(DocumentSearchControl), new PropertyMetadata(null));
        /// <summary>
        /// default(bool) is false, so whole-word and match-case both start off.
        /// </summary>
        public static readonly DependencyProperty ShouldSearchWholeWordProperty = DependencyProperty.Register("ShouldSearchWholeWord", typeof(bool), typeof(DocumentSearchControl), new PropertyMetadata(default(bool)));
        public static readonly DependencyProperty ShouldMatchCaseProperty = DependencyProperty.Register("ShouldMatchCase", typeof(bool), typeof(DocumentSearchControl), new PropertyMetadata(default(bool)));
        /// <summary>
        /// The term starts as null, not an empty string, until something sets it.
        /// </summary>
        public static readonly DependencyProperty CurrentSearchTermProperty = DependencyProperty.Register("CurrentSearchTerm", typeof(string), typeof(DocumentSearchControl), new PropertyMetadata(null));
        /// <summary>
        /// All command properties start null and stay so until assigned or bound.
        /// </summary>
        public static readonly DependencyProperty ExecuteSearchCommandProperty = DependencyProperty.Register("ExecuteSearchCommand", typeof(ICommand), typeof(DocumentSearchControl), new PropertyMetadata(null));
        /// <summary>
        /// Search starts inactive and the options popup starts closed.
        /// </summary>
        public static readonly DependencyProperty IsSearchActiveProperty = DependencyProperty.Register("IsSearchActive", typeof(bool), typeof(DocumentSearchControl), new PropertyMetadata(false));
        /// <summary>
        /// The result message starts as null.
        /// </summary>
        public static readonly DependencyProperty SearchResultMessageProperty = DependencyProperty.Register("SearchResultMessage", typeof(string), typeof(DocumentSearchControl), new PropertyMetadata(null));
        public static readonly DependencyProperty IsOptionsPopupOpenProperty = DependencyProperty.Register("IsOptionsPopupOpen", typeof(bool), typeof(DocumentSearchControl), new PropertyMetadata(false));

        /// <summary>
        /// Each wrapper only reads or writes its dependency property; the casts hold because each
        /// registered type fixes the stored value type.
        /// </summary>
        public bool IsSearchActive
        {
            get => (bool)GetValue(IsSearchActiveProperty);
            set => SetValue(IsSearchActiveProperty, value);
        }

        public ICommand ExecuteSearchCommand
        {
            get => (ICommand)GetValue(ExecuteSearchCommandProperty);
            set => SetValue(ExecuteSearchCommandProperty, value);
        }

        /// <summary>
        /// The term currently being searched for.
        /// </summary>
        public string CurrentSearchTerm
        {
            // WPF bindings call GetValue and SetValue directly, so logic added to these accessors
            // would not run for bound updates.
            get => (string)GetValue(CurrentSearchTermProperty);
            set => SetValue(CurrentSearchTermProperty, value);
        }

        /// <summary>
        /// Whether or not to turn search to case sensitive.
        /// </summary>
        public bool ShouldMatchCase
        {
            get => (bool)GetValue(ShouldMatchCaseProperty);
            set => SetValue(ShouldMatchCaseProperty, value);
        }

        public bool ShouldSearchWholeWord
        {
            get => (bool)GetValue(ShouldSearchWholeWordProperty);
            set => SetValue(ShouldSearchWholeWordProperty, value);
        }

        public ICommand SearchNextCommand
        {
            get => (ICommand)GetValue(SearchNextCommandProperty);
            set => SetValue(SearchNextCommandProperty, value);
        }

        public ICommand SearchPrevCommand
        {
            get => (ICommand)GetValue(SearchPrevCommandProperty);
            set => SetValue(SearchPrevCommandProperty, value);
        }

        public string SearchResultMessage
        {
            get => (string)GetValue(SearchResultMessageProperty);
            set => SetValue(SearchResultMessageProperty, value);
        }

        /// <summary>
        /// Plain bool toggle for the options popup with no change callback, like the other flags.
        /// </summary>
        public bool IsOptionsPopupOpen
        {
            get => (bool)GetValue(IsOptionsPopupOpenProperty);
            set => SetValue(IsOptionsPopupOpenProperty, value);
        }
    }
}
