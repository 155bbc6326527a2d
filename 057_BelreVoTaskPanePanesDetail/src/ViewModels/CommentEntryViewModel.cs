using System;
using System.Windows.Input;
using DMInterfaces;
using BelreVo.TaskPane.Panes.Detail.Properties;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Detail.ViewModels
{
    /// <summary>Comment entry view model.</summary>
    public class CommentEntryViewModel : ViewModelBase
    {
        /// <summary>
        /// Every content change and every delete goes through this controller, so it must be
        /// non-null before either command runs.
        /// </summary>
        private readonly ICommentController _controller;
        
        /// <summary>Backing field for the delete command</summary>
        private ICommand _deleteCommand;
        /// <summary>Backing field for the edit command</summary>
        private ICommand _editCommand;
        /// <summary>Backing field to store if we are in edit mode or not</summary>
        private bool _isInEditMode;
        /// <summary>
        /// Built once on first access; the Edit and Delete entries keep the same command instances
        /// for the life of this object.
        /// </summary>
        private EditMenuOption[] _menuOptions;
        /// <summary>Backing field for the lost focus event handler</summary>
        private ICommand _editTextBoxLostFocusCommand;

        /// <summary><see cref="ILinkedItemComment"/> value accessor.</summary>
        public readonly ILinkedItemComment Source;

        /// <summary>Delete command</summary>
        private ICommand DeleteCommand
        {
            // Private because it is only reached through the Delete entry in MenuOptions, not
            // bound directly.
            get { return _deleteCommand ?? (_deleteCommand = new RelayCommand(Delete)); }
        }

        /// <summary>Edit Text Box Lost Focus Handler that saves the text box when its focus is lost.</summary>
        public ICommand EditTextBoxLostFocusCommand
        {
            get
            {
                // The command parameter is expected to be the text box value; a null parameter
                // throws in OnEditTextBoxLostFocus.
                return _editTextBoxLostFocusCommand ?? (_editTextBoxLostFocusCommand =
                    new RelayCommand(o => OnEditTextBoxLostFocus(o)));
            }
        }

        /// <summary>Returns an aray of edit menu options</summary>
        public EditMenuOption[] MenuOptions
        {
            get
            {
                return _menuOptions ?? (_menuOptions = new[]
                       {
                           new EditMenuOption(Resources.EditCommentLabel, EditCommand),
                           new EditMenuOption(Resources.DeleteCommentLabel, DeleteCommand)
                       });
            }
        }

        /// <summary> Edit command </summary>
        public ICommand EditCommand
        {
            get { return _editCommand ?? (_editCommand = new RelayCommand(Edit)); }
        }

        /// <summary> Comment content.</summary>
        public string Content
        {
            get { return Source.Content; }
            set
            {
                // Each assignment saves all comments through the controller at once, even when the
                // text did not change.
                Source.Content = value;
                _controller.SaveComments();
                OnPropertyChanged("Content");
            }
        }

        /// <summary>Creator of the <see cref="Source"/>comment.</summary>
        public string CreatorDisplayText
        {
            get
            {
                // A missing creator shows the resource text in place of an empty name followed by
                // a colon.
                if (!String.IsNullOrEmpty(Creator))
                {
                    return Creator + ":";
                }
                return Resources.UnknownCreator;
            }
        }

        /// <summary>Creator of the <see cref="Source"/>comment.</summary>
        public string Creator
        {
            get { return Source.Creator; }
        }

        /// <summary>Date the comment was modified.</summary>
        public DateTime DateModified
        {
            get { return Source.DateModified; }
        }

        /// <summary>Gets if the comment in edit mode or not.</summary>
        public bool IsInEditMode
        { 
            get { return _isInEditMode; }
            set 
            { 
                _isInEditMode = value;
                OnPropertyChanged("IsInEditMode");
            }
        }
        
        private void OnEditTextBoxLostFocus(object o)
        {
            // Losing focus always commits the text and leaves edit mode; there is no cancel path
            // here.
            string valueFromTextBox = o.ToString();
            Content = valueFromTextBox;
            IsInEditMode = false;
        }

        private void Delete(object o)
        {
            // Removal from any list that shows this entry is left to the controller.
            _controller.DeleteComment(Source);
        }

        private void Edit(object o)
        {
            IsInEditMode = true;
        }

        /// <summary>Ctor comment entry.</summary>
        /// <param name="source">comment getting wrapped.</param>
        /// <param name="controller">comment controller.</param>
        public CommentEntryViewModel(ILinkedItemComment source, ICommentController controller)
        {
            Source = source;
           // Neither argument is checked; a null source fails on the first property read.
           _controller = controller;
        }
    }
}
