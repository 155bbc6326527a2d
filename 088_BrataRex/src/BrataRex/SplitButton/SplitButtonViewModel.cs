/*
 * Holds the text, tag, icon URI, main command and menu items that a split button binds to, and
 * raises property change notifications through the base class whenever one of the private setters
 * runs. The constructor writes most fields directly, so only the menu collection raises a
 * notification during construction. Update later replaces the text, tag and command with
 * notifications and changes the icon only when a non-blank one is given.
 */
using System;
using System.Collections.ObjectModel;
using System.Windows.Input;
using BelreVo.Utilities.Atlas;

namespace BrataRex.SplitButton
{
    public class SplitButtonViewModel : ViewModelBase
    {
        private string _text;
        private string _tag;
        private string _iconUri;
        private ICommand _mainButtonCommand;
        private ObservableCollection<MenuItemDataModel> _menuItemCollection;

        public ICommand MainButtonCommand
        {
            get => this._mainButtonCommand;
            private set
            {
                this._mainButtonCommand = value;
                this.OnPropertyChanged();
            }
        }

        public string Text
        {
            get => this._text;
            private set
            {
                this._text = value;
                this.OnPropertyChanged();
            }
        }

        public virtual string Tag
        {
            get => this._tag;
            private set
            {
                this._tag = value;
                this.OnPropertyChanged();
            }
        }

        public string IconUri
        {
            get => this._iconUri;
            private set
            {
                this._iconUri = value;
                this.OnPropertyChanged();
            }
        }

        public ObservableCollection<MenuItemDataModel> MenuItemCollection
        {
            get => this._menuItemCollection;
            private set
            {
                this._menuItemCollection = value;
                this.OnPropertyChanged();
            }
        }

        /// <summary>
        /// Leaves every field null.
        /// </summary>
        [Obsolete("Only use for mocking as a last resort.")]
        internal SplitButtonViewModel() { }

        public SplitButtonViewModel(
            string text,
            string tag,
            ICommand mainButtonCommand,
            ObservableCollection<MenuItemDataModel> menuItemCollection,
            string iconUri = "")
        {
            this._text = text;
            this._tag = tag;
            this._mainButtonCommand = mainButtonCommand;
            // Goes through the setter, so this is the only assignment in the constructor that
            // raises PropertyChanged.
            this.MenuItemCollection = menuItemCollection;

            // A null, empty or whitespace iconUri leaves the field null.
            if (!string.IsNullOrWhiteSpace(iconUri))
            {
                this._iconUri = iconUri;
            }
        }

        /// <summary>
        /// Text, tag and command are always replaced, even with null, and each raises its own
        /// PropertyChanged.
        /// </summary>
        public virtual void Update(string text, string tag, ICommand command, string iconUri = "")
        {
            this.Text = text;
            this.Tag = tag;
            this.MainButtonCommand = command;

            // A blank iconUri keeps the previous icon, so Update("A", "b", cmd) after an earlier
            // icon was set still shows that earlier icon.
            if (!string.IsNullOrWhiteSpace(iconUri))
            {
                this.IconUri = iconUri;
            }
        }
    }
}
