/*
 * Adds a favorite entry for OriginalDocumentDefinition under a chosen or root FavoriteDirectory,
 * using the title typed into FavoriteEntryTitle. AddFavoriteEntryCommand can run only while that
 * title has non-whitespace text, and title changes make WPF re-query its CanExecute. When IsActive
 * turns true, the control keeps the binding on FavoriteEntryTitle or puts it back. After a
 * successful add it logs a usage event and sets IsActive to false.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using EvtaTra.Utilities;
using DMUtilities;
using BelreVo.SDM.WPF.Model.General;
using BelreVo.SDM.WPF.ViewModels.Favorites;
using SDMUtilities.Models;
using SDMUtilities.Utilities;

namespace BelreVo.SDM.WPF.Controls.General;

public class AddToFavoriteControl : Control
{
	/// <summary>
	/// Holds the title binding captured on an activation, so a later activation can reattach it
	/// after a local value has replaced it.
	/// </summary>
	private Binding? _savedTitlebBinding;

	public static readonly DependencyProperty AddFavoriteFolderCommandProperty = DependencyProperty.Register("AddFavoriteFolderCommand", typeof(ICommand), typeof(AddToFavoriteControl), new PropertyMetadata(null));

	public static readonly DependencyProperty FavoriteEntryTitleProperty = DependencyProperty.Register("FavoriteEntryTitle", typeof(string), typeof(AddToFavoriteControl), new PropertyMetadata(null));

	public static readonly DependencyProperty RootFavoriteFolderProperty = DependencyProperty.Register("RootFavoriteFolder", typeof(FavoriteDirectory), typeof(AddToFavoriteControl), new PropertyMetadata(null));

	public static readonly DependencyProperty IsActiveProperty = DependencyProperty.Register("IsActive", typeof(bool), typeof(AddToFavoriteControl), new PropertyMetadata(false));

	public static readonly DependencyProperty OriginalDocumentDefinitionProperty = DependencyProperty.Register("OriginalDocumentDefinition", typeof(IDocumentDefinition), typeof(AddToFavoriteControl), new PropertyMetadata(null));

	public IDocumentDefinition OriginalDocumentDefinition
	{
		get
		{
			return (IDocumentDefinition)GetValue(OriginalDocumentDefinitionProperty);
		}
		set
		{
			SetValue(OriginalDocumentDefinitionProperty, value);
		}
	}

	public bool IsActive
	{
		get
		{
			return (bool)GetValue(IsActiveProperty);
		}
		set
		{
			SetValue(IsActiveProperty, value);
		}
	}

	public ICommand AddFavoriteFolderCommand
	{
		get
		{
			return (ICommand)GetValue(AddFavoriteFolderCommandProperty);
		}
		set
		{
			SetValue(AddFavoriteFolderCommandProperty, value);
		}
	}

	/// <summary>
	/// Each read returns a new RelayCommand. Its enablement depends only on FavoriteEntryTitle, not
	/// on the command parameter.
	/// </summary>
	public ICommand AddFavoriteEntryCommand => new RelayCommand(AddFavoriteEntryImpl, CanAddFavoriteEntryImpl);

	public string? FavoriteEntryTitle
	{
		get
		{
			return (string?)GetValue(FavoriteEntryTitleProperty);
		}
		set
		{
			SetValue(FavoriteEntryTitleProperty, value);
		}
	}

	public FavoriteDirectory? RootFavoriteFolder
	{
		get
		{
			return (FavoriteDirectory?)GetValue(RootFavoriteFolderProperty);
		}
		set
		{
			SetValue(RootFavoriteFolderProperty, value);
		}
	}

	private bool CanAddFavoriteEntryImpl(object o)
	{
		return !string.IsNullOrWhiteSpace(FavoriteEntryTitle);
	}

	protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
	{
		base.OnPropertyChanged(e);
		// Changing the title has to trigger a re-query, or the add command would keep its old
		// enabled state.
		if (e.Property == FavoriteEntryTitleProperty)
		{
			CommandManager.InvalidateRequerySuggested();
		}
		else
		{
			// Only the transition of IsActive to true goes on; deactivation and other properties
			// stop here.
			if (!(e.Property == IsActiveProperty) || !IsActive)
			{
				return;
			}
			BindingExpression bindingExpression = GetBindingExpression(FavoriteEntryTitleProperty);
			if (bindingExpression != null)
			{
				// While a binding is still attached it is saved and left in place. For example,
				// the first activation stores it, and a later activation after the user's typing
				// replaced it restores it on the next line.
				_savedTitlebBinding = bindingExpression.ParentBinding;
				return;
			}
			SetBinding(FavoriteEntryTitleProperty, _savedTitlebBinding);
		}
	}

	private void AddFavoriteEntryImpl(object o)
	{
		// A FavoriteDirectory passed as the command parameter becomes the target. Any other
		// parameter, including null, falls back to RootFavoriteFolder. If that is also unset, an
		// error is logged and nothing is added.
		if (o is not FavoriteDirectory favoriteDirectory)
		{
			if (RootFavoriteFolder == null)
			{
				Logger.LogError("Root favorite folder is not set.");
				return;
			}
			favoriteDirectory = RootFavoriteFolder;
		}
		favoriteDirectory.AddFavoriteEntry(FavoriteEntry.CreateFavoriteEntry(favoriteDirectory, FavoriteEntryTitle, OriginalDocumentDefinition));
		UsageLogger.Log(SdmUsageEvent.FavoriteAdded);
		// Clearing IsActive after the add means the next activation runs the binding check above
		// again.
		IsActive = false;
	}
}
