/*
 * A WPF user control that wraps a hosted WinForms rich text box with a formatting toolbar, formula
 * tokens and an attachment list. Toolbar handlers, key shortcuts and the context menu all act on
 * the text box's current selection, and UpdateStyleInputs copies the selection's font, colours and
 * alignment back into the toolbar. InsertFQL writes formula tokens fetched through
 * BelreVo_APIClass into the text, and ExecuteFQL later finds those tokens with FQL_REGEXP and
 * replaces each with the value GetFQLValue returns. Files dropped on the text box or on the list
 * become Attachment entries, which are mirrored into AttachmentProvider when one is set. Opening
 * an attachment either starts the local file or asks the provider to fetch it first.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;
using System.Windows.Forms;
using Microsoft.Win32;
using System.Diagnostics;
using System.Windows.Controls.Primitives;
using BelreVo.Interop.BelreVo_API;
using Newtonsoft.Json;
using System.Xml.Linq;
using RichTextBox = System.Windows.Forms.RichTextBox;
using ContextMenu = System.Windows.Forms.ContextMenu;
using MenuItem = System.Windows.Forms.MenuItem;
using ToolTip = System.Windows.Forms.ToolTip;
using KeyEventArgs = System.Windows.Forms.KeyEventArgs;
using DragEventArgs = System.Windows.DragEventArgs;
using FontStyle = System.Drawing.FontStyle;
using FontFamily = System.Windows.Media.FontFamily;
using ListViewItem = System.Windows.Controls.ListViewItem;

namespace RMSContribution
{
  /// <summary>
  /// Interaction logic for Editor.xaml
  /// </summary>
  public partial class Editor : System.Windows.Controls.UserControl
  {
    /// <summary>
    /// Group 1 is an optional symbol made of word characters, '|' or '-', then the literal "^%"
    /// marker, then group 2, the formula: letters or underscores with optional bracketed arguments.
    /// For "IBM^%PRICE" group 1 is "IBM" and group 2 is "PRICE"; for "^%AVG(5)" group 1 is empty
    /// and group 2 is "AVG(5)". Inside the character classes '|' is a literal character.
    /// </summary>
    public const string FQL_REGEXP = @"([\w|-]*)\^%(\(?[a-z|A-Z|_]+(\(.+?\))?\)?)";

    /// <summary>
    /// The WinForms control hosted in editorTextBoxHost; every toolbar, menu and key handler edits
    /// it through its selection properties.
    /// </summary>
    private RichTextBox editorTextBox;

    /// <summary>
    /// Editor symbol.
    /// </summary>
    public string Symbol
    {
      get;
      set;
    }

    /// <summary>
    /// Set to true on every text change by OnEditorTextBoxTextChanged; nothing here resets it, so
    /// the owner clears it after saving.
    /// </summary>
    public bool Dirty
    {
      get;
      set;
    }

    /// <summary>
    /// Optional back end for attachments. When null, attachments are only kept in the list view,
    /// dropped data is written to Settings.CacheDir and files that are not on disk cannot be
    /// opened.
    /// </summary>
    public IAttachmentProvider AttachmentProvider
    {
      get;
      set;
    }

    private ToolTip tip = new ToolTip();

    public Editor()
    {
      InitializeComponent();

      // The hosted child is cast to the WinForms type; OnToolBarNumbersClick later casts it
      // further to CustomRichTextBox, so the hosted control must be of that type for numbering to
      // work.
      editorTextBox = (RichTextBox)editorTextBoxHost.Child;
      editorTextBox.ContextMenu = CreateContextMenu();

      ((GridView)attachmentsListView.View).Columns[3].Width = double.NaN;

      fontDropDown.ItemsSource = Fonts.SystemFontFamilies;
      // Selecting Arial in the drop-down and setting an Arial 10 font make the toolbar and the
      // text box start in the same state.
      SelectFontByName("Arial");
      editorTextBox.Font = new System.Drawing.Font("Arial", 10);

      foregroundColorPicker.IsForeground = true;
      backgroundColorPicker.IsForeground = false;
    }

    /// <summary>
    /// Builds the WinForms right-click menu for the text box. Entries with the caption "-" are
    /// drawn as separators, and the last two entries hand over to the formula insertion and
    /// evaluation used by the toolbar.
    /// </summary>
    private ContextMenu CreateContextMenu()
    {
      ContextMenu contextMenu = new ContextMenu();

      MenuItem menuItem = new System.Windows.Forms.MenuItem("Undo");
      menuItem.Click += delegate (object sender, EventArgs e)
      {
        this.editorTextBox.Undo();
      };
      menuItem.Shortcut = Shortcut.CtrlU;
      contextMenu.MenuItems.Add(menuItem);

      menuItem = new System.Windows.Forms.MenuItem("Redo");
      menuItem.Click += delegate (object sender, EventArgs e)
      {
        this.editorTextBox.Redo();
      };
      menuItem.Shortcut = Shortcut.CtrlZ;
      contextMenu.MenuItems.Add(menuItem);

      menuItem = new MenuItem("-");
      contextMenu.MenuItems.Add(menuItem);

      menuItem = new System.Windows.Forms.MenuItem("Cut");
      menuItem.Shortcut = Shortcut.CtrlX;
      menuItem.Click += delegate (object sender, EventArgs e)
      {
        this.editorTextBox.Cut();
      };
      contextMenu.MenuItems.Add(menuItem);

      menuItem = new System.Windows.Forms.MenuItem("Copy");
      menuItem.Shortcut = Shortcut.CtrlC;
      menuItem.Click += delegate (object sender, EventArgs e)
      {
        this.editorTextBox.Copy();
      };
      contextMenu.MenuItems.Add(menuItem);

      menuItem = new System.Windows.Forms.MenuItem("Paste");
      menuItem.Shortcut = Shortcut.CtrlV;
      menuItem.Click += delegate (object sender, EventArgs e)
      {
        this.editorTextBox.Paste();
      };
      contextMenu.MenuItems.Add(menuItem);

      menuItem = new MenuItem("-");
      contextMenu.MenuItems.Add(menuItem);

      menuItem = new System.Windows.Forms.MenuItem("Select All");
      menuItem.Shortcut = Shortcut.CtrlA;
      menuItem.Click += delegate (object sender, EventArgs e)
      {
        this.editorTextBox.SelectAll();
      };
      contextMenu.MenuItems.Add(menuItem);

      menuItem = new MenuItem("-");
      contextMenu.MenuItems.Add(menuItem);

      menuItem = new System.Windows.Forms.MenuItem("Insert Formula(s)");
      menuItem.Click += delegate (object sender, EventArgs e)
      {
        this.InsertFQL();
      };
      contextMenu.MenuItems.Add(menuItem);

      menuItem = new System.Windows.Forms.MenuItem("Evaluate Formulas");
      menuItem.Click += delegate (object sender, EventArgs e)
      {
        this.ExecuteFQL();
      };
      contextMenu.MenuItems.Add(menuItem);

      return contextMenu;
    }

    /// <summary>
    /// Returns the live control rather than a copy, so callers can read or change its text and
    /// formatting directly.
    /// </summary>
    public RichTextBox GetTextBox()
    {
      return editorTextBox;
    }

    /// <summary>
    /// Enable and Disable switch the toolbar, the text box and the attachment list together.
    /// </summary>
    public void Enable()
    {
      mainToolBar.IsEnabled = true;
      GetTextBox().Enabled = true;
      attachmentsListView.IsEnabled = true;
    }

    public void Disable()
    {
      mainToolBar.IsEnabled = false;
      GetTextBox().Enabled = false;
      attachmentsListView.IsEnabled = false;
    }

    /// <summary>
    /// Also hides the toolbar and collapses its grid row to 0 px when read-only, restoring the 20
    /// px row otherwise, and locks the splitter so the layout cannot be resized while read-only.
    /// </summary>
    public void SetReadOnly(bool readOnly)
    {
      editorTextBox.ReadOnly = readOnly;
      // Sets white explicitly because a WinForms text box greys its background when ReadOnly is
      // set.
      editorTextBox.BackColor = System.Drawing.Color.White;
      gridSplitter.IsEnabled = !readOnly;

      if (readOnly)
      {
        mainToolBar.Visibility = Visibility.Collapsed;
        grid.RowDefinitions[0].Height = new GridLength(0, GridUnitType.Pixel); // Main Toolbar
      }
      else
      {
        grid.RowDefinitions[0].Height = new GridLength(20, GridUnitType.Pixel); // Main Toolbar
        mainToolBar.Visibility = Visibility.Visible;
      }
    }

    /// <summary>
    /// Registers a file already on disk. It is marked 100 % downloaded with LocalFile set to the
    /// full path. A hash failure is only logged, so the attachment is still listed and passed to
    /// the provider.
    /// </summary>
    public void AddAttachment(string fullName, string name, long size)
    {
      Attachment attachment = new Attachment();
      attachment.Name = name;
      attachment.Size = size;

      // Note that the full name (path and extension) is used here, since this is the local file definition.
      attachment.LocalFile = fullName;
      attachment.DownloadPercentage = 100;

      try
      {
        attachment.UpdateLocalHash();
      }
      catch (Exception e)
      {
        Logger.Error("Error updating local hash.", e);
      }

      attachmentsListView.Items.Add(attachment);

      if (AttachmentProvider != null)
      {
        // A new local attachment is always passed to the provider as not perished.
        bool contributionIsPerished = false;

        AttachmentProvider.Add(attachment, contributionIsPerished);
      }
    }

    /// <summary>
    /// Toggles one style bit on the selection. With a single font in the selection, the bit is
    /// simply XOR-ed. A mixed selection has a null SelectionFont, so the method walks it run by run
    /// and gives every run the same result. Example: "abCD" with "ab" bold Arial and "CD" plain
    /// Times, toggling Bold: the first run "ab" already has bold, so addStyle stays false, "ab"
    /// loses bold, "CD" is left alone, and all four characters end up plain.
    /// </summary>
    private void ToggleFontStyle(RichTextBox rtb, FontStyle style)
    {
      if (rtb.SelectionFont != null)
      {
        rtb.SelectionFont = new System.Drawing.Font(rtb.SelectionFont, rtb.SelectionFont.Style ^ style);
      }
      else
      {
        // The original selection is saved here and restored at the end, because the walk below
        // moves SelectionStart and SelectionLength.
        int selectionStart = rtb.SelectionStart;
        int selectionLength = rtb.SelectionLength;

        rtb.SelectionLength = 0;
        bool initStyleSet = false;
        bool selectionSet = false;
        bool addStyle = false;

        do
        {
          selectionSet = (rtb.SelectionStart + rtb.SelectionLength) == (selectionStart + selectionLength);

          if (!selectionSet)
          {
            // Grows the probe by one character. The run ends when SelectionFont turns null, which
            // means the probe now spans two different fonts.
            rtb.SelectionLength++;
          }

          if (selectionSet || ((rtb.SelectionFont == null) && (rtb.SelectionLength > 1)))
          {
            if (!selectionSet)
            {
              // Steps back the one character that made the font mixed, so the probe covers exactly
              // one uniform run.
              rtb.SelectionLength--;
            }

            // The first run decides the direction. If it lacks the style, the style is added to
            // every run.
            if (!initStyleSet)
            {
              if ((rtb.SelectionFont.Style & style) == 0)
              {
                addStyle = true;
              }

              initStyleSet = true;
            }

            // With addStyle true, the style is added where missing. With it false, the style
            // is removed where present. This way every run ends up in the same state instead of
            // each run flipping on its own.
            if (((addStyle) && ((rtb.SelectionFont.Style & style) == 0)) ||
            ((!addStyle) && ((rtb.SelectionFont.Style & style) != 0)))
            {
              rtb.SelectionFont = new System.Drawing.Font(rtb.SelectionFont.FontFamily.Name, rtb.SelectionFont.Size, rtb.SelectionFont.Style ^ style);
            }

            // Moves the empty probe to the first character after the run just handled.
            rtb.SelectionStart = rtb.SelectionStart + rtb.SelectionLength;
            rtb.SelectionLength = 0;
          }
        }
        while (!selectionSet);

        rtb.SelectionStart = selectionStart;
        rtb.SelectionLength = selectionLength;
      }
    }

    /// <summary>
    /// FileInfo reads each file's length from disk, so a path that does not exist throws here and
    /// stops the files after it.
    /// </summary>
    public void AddAttachments(string[] files)
    {
      foreach (String file in files)
      {
        FileInfo fileInfo = new FileInfo(file);
        AddAttachment(fileInfo.FullName, fileInfo.Name, fileInfo.Length);
      }
    }

    /// <summary>
    /// Removes each selected item from both the list and the provider, one item at a time.
    /// </summary>
    private void RemoveSelectedAttachments()
    {
      // Prevents exception: 'Collection was modified; enumeration operation may not execute'.
      foreach (Object attachment in new ArrayList(attachmentsListView.SelectedItems))
      {
        attachmentsListView.Items.Remove(attachment);

        if (AttachmentProvider != null)
        {
          AttachmentProvider.Remove((Attachment)attachment);
        }
      }
    }

    /// <summary>
    /// Shows the message to the user and also logs it; callers may pass a null exception.
    /// </summary>
    private void Error(string message, Exception e)
    {
      System.Windows.Forms.MessageBox.Show(message);
      Logger.Error(message, e);
    }

    /// <summary>
    /// Opens the BelreVo "Formula Lookup" application and inserts each formula it returns at the
    /// caret. Formulas are separated by single spaces, and each one is rewritten into the "^%"
    /// token form that ExecuteFQL matches. Any failure, including a non-numeric count, is logged
    /// and stops the insertion. Text already inserted stays in place.
    /// </summary>
    public void InsertFQL()
    {
      BelreVo_APIClass api = new BelreVo_APIClass();
      api.Internal("RMS");
      try
      {
        object[] requests = new object[] { };
        object[] result = (object[])api.RunApplication("Formula Lookup", ref requests);

        // result[0] holds the formula count as a string, and the formulas start at result[2];
        // result[1] is not read.
        int formulaCount = int.Parse((string)result[0]);
        Logger.Debug("Number of formulas: " + formulaCount);

        for (int index = 0; index < formulaCount; index++)
        {
          string fql = (string)result[index + 2];
          Logger.Debug("Formula: " + fql);

          // Example: "IBM^(PRICE)" becomes "IBM^PRICE)"; it ends in ")" and has no "(", so one ")"
          // is cut, giving "IBM^PRICE" and then "IBM^%PRICE". "IBM^(AVG(5))" becomes
          // "IBM^AVG(5))", which ends in "))", so it is trimmed to "IBM^AVG(5)" and then
          // "IBM^%AVG(5)".
          fql = fql.Replace("^(", "^");

          if (fql.EndsWith("))") || (fql.EndsWith(")") && !fql.Contains("(")))
          {
            fql = fql.Substring(0, fql.Length - 1);
          }

          // Assigning SelectedText replaces the selection and leaves the caret after the new text,
          // so the next formula follows this one.
          editorTextBox.SelectedText = fql.Replace("^", "^%");

          if (index < formulaCount - 1)
          {
            editorTextBox.SelectedText = " ";
          }
        }
      }
      catch (Exception e)
      {
        Logger.Error("Formula Lookup error.", e);
      }
    }

    /// <summary>
    /// Evaluates every formula token in the selection, or in the whole text when nothing is
    /// selected. Each pass matches only against the still unprocessed rest of the range and
    /// replaces the first token there. At the end the original range is reselected, with its length
    /// adjusted for the replacements.
    /// </summary>
    public void ExecuteFQL()
    {
      if (editorTextBox.SelectionLength == 0)
      {
        editorTextBox.SelectAll();
      }

      int start = editorTextBox.SelectionStart;
      int length = editorTextBox.SelectionLength;

      try
      {
        // Example: range start 0, length 20, and a 10-character match at offset 5 evaluates to
        // "42". length becomes 20 + 2 - 10 = 12, index becomes 5 + 2 = 7, and the next pass
        // selects 5 characters from position 7. When a token has no value it stays as text and is
        // skipped over, so the loop always moves forward and ends once no match is left.
        while (true)
        {
          MatchCollection matches = Regex.Matches(editorTextBox.SelectedText, FQL_REGEXP);

          if (matches.Count == 0)
          {
            break;
          }

          string symbol = matches[0].Groups[1].Value;

          if (String.IsNullOrEmpty(symbol))
          {
            symbol = this.Symbol;
          }

          string fql = matches[0].Groups[2].Value;
          string result = GetFQLValue(symbol, fql);
          // Match indexes are relative to SelectedText, so the selection start is added to turn
          // them into text box positions.
          int matchStart = editorTextBox.SelectionStart + matches[0].Index;

          if (result != null)
          {
            editorTextBox.Select(matchStart, matches[0].Length);
            editorTextBox.SelectedText = result;

            length += result.Length - matches[0].Length;
          }

          int index = matchStart + (result != null ? result.Length : matches[0].Length);

          editorTextBox.Select(index, start + length - index);
        }
      }
      catch (Exception e)
      {
        Logger.Error("Error evaluating FQL.", e);
      }

      editorTextBox.SelectionStart = start;
      editorTextBox.SelectionLength = length;
    }

    /// <summary>
    /// Saves the content as plain text into a memory stream, rewinds it and reads it back, which
    /// drops all RTF formatting.
    /// </summary>
    public string GetPlainText()
    {
      using (Stream stream = new MemoryStream())
      {
        this.GetTextBox().SaveFile(stream, RichTextBoxStreamType.PlainText);
        stream.Position = 0;
        return new StreamReader(stream).ReadToEnd();
      }
    }

    #region Toolbar
    /// <summary>
    /// Converts the picker brush's hex string form into a System.Drawing colour for the WinForms
    /// selection.
    /// </summary>
    public void OnToolBarForegroundColorChanged(object sender, EventArgs e)
    {
      editorTextBox.SelectionColor = System.Drawing.ColorTranslator.FromHtml(foregroundColorPicker.CurrentColor.ToString());
    }

    public void OnToolBarBackgroundColorChanged(object sender, EventArgs e)
    {
      editorTextBox.SelectionBackColor = System.Drawing.ColorTranslator.FromHtml(backgroundColorPicker.CurrentColor.ToString());
    }

    public void OnToolBarBoldClick(object sender, RoutedEventArgs e)
    {
      ToggleFontStyle(editorTextBox, System.Drawing.FontStyle.Bold);
      UpdateStyleInputs();
    }

    public void OnToolBarItalicClick(object sender, RoutedEventArgs e)
    {
      ToggleFontStyle(editorTextBox, System.Drawing.FontStyle.Italic);
      UpdateStyleInputs();
    }

    public void OnToolBarUnderlineClick(object sender, RoutedEventArgs e)
    {
      ToggleFontStyle(editorTextBox, System.Drawing.FontStyle.Underline);

      UpdateStyleInputs();
    }

    public void OnTooBarExecuteFQLClick(object sender, RoutedEventArgs e)
    {
      InsertFQL();
    }

    /// <summary>
    /// Toggles plain bullets on the paragraphs of the selection.
    /// </summary>
    public void OnToolBarBulletsClick(object sender, RoutedEventArgs e)
    {
      editorTextBox.SelectionBullet = !editorTextBox.SelectionBullet;
    }

    public void OnToolBarNumbersClick(object sender, RoutedEventArgs e)
    {
      ((RMSContribution.Controls.CustomRichTextBox)editorTextBox).ToggleNumberedBullet();
    }

    public void OnToolBarCutClick(object sender, RoutedEventArgs e)
    {
      editorTextBox.Cut();
    }

    public void OnToolBarCopyClick(object sender, RoutedEventArgs e)
    {
      editorTextBox.Copy();
    }

    public void OnToolBarPasteClick(object sender, RoutedEventArgs e)
    {
      editorTextBox.Paste();
    }

    public void OnToolBarUndoClick(object sender, RoutedEventArgs e)
    {
      editorTextBox.Undo();
    }

    /// <summary>
    /// These three alignment handlers keep exactly one of the three alignment menu items checked,
    /// matching the alignment just applied.
    /// </summary>
    public void OnToolBarLeftAlignClick(object sender, RoutedEventArgs e)
    {
      editorTextBox.SelectionAlignment = System.Windows.Forms.HorizontalAlignment.Left;
      LeftAlignMenuItem.IsChecked = true;
      CenterAlignMenuItem.IsChecked = false;
      RightAlignMenuItem.IsChecked = false;
    }

    public void OnToolBarCenterAlignClick(object sender, RoutedEventArgs e)
    {
      editorTextBox.SelectionAlignment = System.Windows.Forms.HorizontalAlignment.Center;
      LeftAlignMenuItem.IsChecked = false;
      CenterAlignMenuItem.IsChecked = true;
      RightAlignMenuItem.IsChecked = false;
    }

    public void OnToolBarRightAlignClick(object sender, RoutedEventArgs e)
    {
      editorTextBox.SelectionAlignment = System.Windows.Forms.HorizontalAlignment.Right;
      LeftAlignMenuItem.IsChecked = false;
      CenterAlignMenuItem.IsChecked = false;
      RightAlignMenuItem.IsChecked = true;
    }

    public void OnToolBarCheckSpelling(object sender, RoutedEventArgs e)
    {
    }

    /// <summary>
    /// After the toggle, the menu check mark is read back from the selection's font.
    /// </summary>
    public void OnToolBarStrikethroughClick(object sender, RoutedEventArgs e)
    {
      ToggleFontStyle(editorTextBox, System.Drawing.FontStyle.Strikeout);

      StrikethroughMenuItem.IsChecked = (editorTextBox.SelectionFont.Style & System.Drawing.FontStyle.Strikeout) != 0;
    }

    /// <summary>
    /// Compares by the family's string form and stops at the first match; an unknown name leaves
    /// the drop-down unchanged.
    /// </summary>
    private void SelectFontByName(string name)
    {
      foreach (FontFamily fontFamily in fontDropDown.Items)
      {
        if (fontFamily.ToString() == name)
        {
          fontDropDown.SelectedItem = fontFamily;
          break;
        }
      }
    }

    /// <summary>
    /// Entries are parsed as integers and compared with the float size, so a size such as 10.5
    /// matches no entry and the drop-down keeps its previous item.
    /// </summary>
    private void SelectFontSize(float size)
    {
      foreach (ComboBoxItem comboBoxItem in fontSizeDropDown.Items)
      {
        if (int.Parse(comboBoxItem.Content.ToString()) == size)
        {
          fontSizeDropDown.SelectedItem = comboBoxItem;
          break;
        }
      }
    }

    /// <summary>
    /// The alpha channel is dropped when converting to WPF colours. Each picker has its own try
    /// block, so a failure in one still lets the other update.
    /// </summary>
    private void SelectFontColor(System.Drawing.Color foregroundColor, System.Drawing.Color backgroundColor)
    {
      try
      {
        foregroundColorPicker.CurrentColor = new SolidColorBrush(System.Windows.Media.Color.FromRgb(foregroundColor.R, foregroundColor.G, foregroundColor.B));
      }
      catch (Exception e)
      {
        Logger.Error("Error selecting foreground colour.", e);
      }

      try
      {
        backgroundColorPicker.CurrentColor = new SolidColorBrush(System.Windows.Media.Color.FromRgb(backgroundColor.R, backgroundColor.G, backgroundColor.B));
      }
      catch (Exception e)
      {
        Logger.Error("Error selecting background colour.", e);
      }
    }

    /// <summary>
    /// Applies the chosen family to the selection and keeps each run's size and style. A mixed
    /// selection is walked run by run exactly as in ToggleFontStyle.
    /// </summary>
    private void OnToolBarFontChanged(object sender, SelectionChangedEventArgs e)
    {
      try
      {
        FontFamily family = (FontFamily)fontDropDown.SelectedItem;

        if (editorTextBox.SelectionFont != null)
        {
          editorTextBox.SelectionFont = new System.Drawing.Font(family.ToString(), editorTextBox.SelectionFont.Size, editorTextBox.SelectionFont.Style);
        }
        else
        {
          int selectionStart = editorTextBox.SelectionStart;
          int selectionLength = editorTextBox.SelectionLength;

          editorTextBox.SelectionLength = 0;
          bool selectionSet = false;

          do
          {
            selectionSet = (editorTextBox.SelectionStart + editorTextBox.SelectionLength) == (selectionStart + selectionLength);

            if (!selectionSet)
            {
              editorTextBox.SelectionLength++;
            }

            if (selectionSet || ((editorTextBox.SelectionFont == null) && (editorTextBox.SelectionLength > 1)))
            {
              if (!selectionSet)
              {
                editorTextBox.SelectionLength--;
              }

              editorTextBox.SelectionFont = new System.Drawing.Font(family.ToString(), editorTextBox.SelectionFont.Size, editorTextBox.SelectionFont.Style);

              editorTextBox.SelectionStart = editorTextBox.SelectionStart + editorTextBox.SelectionLength;
              editorTextBox.SelectionLength = 0;
            }
          }
          while (!selectionSet);

          editorTextBox.SelectionStart = selectionStart;
          editorTextBox.SelectionLength = selectionLength;
        }
      }
      catch (Exception error)
      {
        Logger.Error("Error changing font.", error);
      }
    }

    /// <summary>
    /// Applies the chosen size to the selection and keeps each run's family and style. It returns
    /// without change when the text box, the drop-down, the selection font or the selected item is
    /// null.
    /// </summary>
    private void OnToolBarFontSizeChanged(object sender, SelectionChangedEventArgs e)
    {
      try
      {
        if ((editorTextBox == null) || (fontSizeDropDown == null) || (editorTextBox.SelectionFont == null) || (fontSizeDropDown.SelectedItem == null))
        {
          return;
        }

        // The entry content is parsed as a float, so "12" gives 12f.
        float fontSize = float.Parse(((ComboBoxItem)fontSizeDropDown.SelectedItem).Content.ToString());

        if (editorTextBox.SelectionFont != null)
        {
          editorTextBox.SelectionFont = new System.Drawing.Font(editorTextBox.SelectionFont.FontFamily.Name, fontSize, editorTextBox.SelectionFont.Style);
        }
        else
        {
          int selectionStart = editorTextBox.SelectionStart;
          int selectionLength = editorTextBox.SelectionLength;

          editorTextBox.SelectionLength = 0;
          bool selectionSet = false;

          do
          {
            selectionSet = (editorTextBox.SelectionStart + editorTextBox.SelectionLength) == (selectionStart + selectionLength);

            if (!selectionSet)
            {
              editorTextBox.SelectionLength++;
            }

            if (selectionSet || ((editorTextBox.SelectionFont == null) && (editorTextBox.SelectionLength > 1)))
            {
              if (!selectionSet)
              {
                editorTextBox.SelectionLength--;
              }

              editorTextBox.SelectionFont = new System.Drawing.Font(editorTextBox.SelectionFont.FontFamily.Name, fontSize, editorTextBox.SelectionFont.Style);

              editorTextBox.SelectionStart = editorTextBox.SelectionStart + editorTextBox.SelectionLength;
              editorTextBox.SelectionLength = 0;
            }
          }
          while (!selectionSet);

          editorTextBox.SelectionStart = selectionStart;
          editorTextBox.SelectionLength = selectionLength;
        }
      }
      catch (Exception error)
      {
        Logger.Error("Error changing font size.", error);
      }
    }

    /// <summary>
    /// Builds an RTF table from the dialog's counts and inserts it in place of the selection. When
    /// either count is zero or less, nothing is inserted.
    /// </summary>
    public void OnToolBarInsertTableClick(object sender, RoutedEventArgs e)
    {
      InsertTableDialog dialog = new InsertTableDialog();
      dialog.ShowDialog();
      if ((dialog.Columns > 0) && (dialog.Rows > 0))
      {
        // Cell boundaries are in twips (1440 per inch) and accumulate per column, so 3 columns
        // give \cellx2000, \cellx4000 and \cellx6000.
        int CellWidth = 2000;
        StringBuilder sb = new StringBuilder();

        sb.Append(@"{\rtf1");
        for (int row = 1; row <= dialog.Rows; ++row)
        {
          sb.Append(@"\trowd");
          for (int col = 1; col <= dialog.Columns; ++col)
          {
            sb.Append(@"\cellx" + (col * CellWidth).ToString());
          }
          sb.Append(@"\intbl \cell \cell \row");
          sb.Append(@"\pard");
        }
        sb.Append(@"}");

        editorTextBox.SelectedRtf = sb.ToString();
      }
    }

    public void OnToolBarInsertFQLClick(object sender, RoutedEventArgs e)
    {
      InsertFQL();
    }

    public void OnToolBarExecuteFQLClick(object sender, RoutedEventArgs e)
    {
      ExecuteFQL();
    }

    public void Refresh()
    {
      mainToolBar.InvalidateVisual();
      editorTextBox.Refresh();
      attachmentsListView.InvalidateVisual();
    }
    #endregion Toolbar

    #region EditorTextBox
    /// <summary>
    /// Data carrying the "RTF in UTF8" or "RTF As Text" format is treated as rich text dragged
    /// inside the editor rather than as dropped files.
    /// </summary>
    private bool IsInternalDrag(System.Windows.Forms.DragEventArgs e)
    {
      string[] formats = e.Data.GetFormats();

      foreach (String format in formats)
      {
        if ((format == "RTF in UTF8") || (format == "RTF As Text"))
        {
          return true;
        }
      }

      return false;
    }

    /// <summary>
    /// An internal drag without Ctrl moves the text. Holding Ctrl, or dragging anything else such
    /// as files, copies it.
    /// </summary>
    private void OnEditorTextBoxDragEnterOver(object sender, System.Windows.Forms.DragEventArgs e)
    {
      if (IsInternalDrag(e) && ((e.KeyState & 8) == 0)) // The 8 from KeyState is value for [CTRL]
      {
        e.Effect = System.Windows.Forms.DragDropEffects.Move;
      }
      else
      {
        e.Effect = System.Windows.Forms.DragDropEffects.Copy;
      }
    }

    /// <summary>
    /// Turns a WinForms or WPF drop into file paths, with the WinForms event taken first and null
    /// returned when both are null. When the drop is not real files, each name is paired by index
    /// with the memory stream at the same index and written to disk, and the array entry is
    /// replaced by the new path, so callers always receive paths on disk.
    /// </summary>
    private string[] GetFilesFromDrop(System.Windows.Forms.DragEventArgs formsEvent, DragEventArgs wpfEvent)
    {
      DroppedObject droppedObject;

      if (formsEvent != null)
      {
        droppedObject = new DroppedObject(formsEvent.Data);
      }
      else if (wpfEvent != null)
      {
        droppedObject = new DroppedObject(wpfEvent.Data);
      }
      else
      {
        return null;
      }

      // The names are read before the using block, which disposes droppedObject when it ends.
      String[] fileNames = droppedObject.GetFileNames();

      using (droppedObject)
      {
        if (!droppedObject.IsRealFiles())
        {
          MemoryStream[] dataStreams = droppedObject.GetMemoryStreams();

          for (int i = 0; i < fileNames.Length; i++)
          {
            String fileName = fileNames[i];
            MemoryStream dataStream = dataStreams[i];

            String dir;

            if (AttachmentProvider != null)
            {
              dir = AttachmentProvider.GetTempDir();
            }
            else
            {
              dir = Settings.CacheDir;
            }

            // The directory and name are joined by plain concatenation, so the directory must
            // already end with a path separator.
            fileNames[i] = dir + fileName;
            FileStream file = File.Create(fileNames[i]);
            dataStream.WriteTo(file);
            file.Dispose();
          }
        }
      }

      return fileNames;
    }

    /// <summary>
    /// Attaches dropped files. When the list was empty, its grid row is first opened to 100 px so
    /// the new entries are visible. Errors at each stage are logged rather than shown, and a null
    /// result ends the handler.
    /// </summary>
    private void OnEditorTextBoxDragDrop(object sender, System.Windows.Forms.DragEventArgs e)
    {
      string[] files = null;

      try
      {
        files = GetFilesFromDrop(e, null);
      }
      catch (Exception error)
      {
        Logger.Error("Error getting files from drop.", error);
      }

      if (files == null)
      {
        return;
      }

      if (attachmentsListView.Items.Count == 0)
      {
        try
        {
          grid.RowDefinitions[3].Height = (GridLength)new GridLengthConverter().ConvertFromString("100");
        }
        catch (Exception error)
        {
          Logger.Error("Error setting height of attachments list view.", error);
        }
      }

      try
      {
        AddAttachments(files);
      }
      catch (Exception error)
      {
        Logger.Error("Error attaching files.", error);
      }

      e.Data.SetData(null);
    }
    #endregion EditorTextBox

    #region EditorTextBox
    /// <summary>
    /// The text after the first '#' is the target; without a '#', IndexOf gives -1 and the whole
    /// text is used. Only absolute http, https, mailto and ftp URIs are started; anything else is
    /// logged and ignored.
    /// </summary>
    private void OnEditorTextBoxLinkClicked(object sender, System.Windows.Forms.LinkClickedEventArgs e)
    {
      string target = e.LinkText.Substring(e.LinkText.IndexOf("#") + 1);
      Uri uri;

      if (Uri.TryCreate(target, UriKind.Absolute, out uri) &&
        ((uri.Scheme == Uri.UriSchemeHttp) || (uri.Scheme == Uri.UriSchemeHttps) ||
        (uri.Scheme == Uri.UriSchemeMailto) || (uri.Scheme == Uri.UriSchemeFtp)))
      {
        System.Diagnostics.Process.Start(uri.AbsoluteUri);
      }
      else
      {
        Logger.Info("Not opening link \"" + target + "\".");
      }
    }

    /// <summary>
    /// Builds a key string such as "Ctrl+B" from the modifier flags and the key code. KeyCode
    /// carries no modifier bits, so its value casts straight to the letter. Bold, italic and
    /// underline are marked handled. The Ctrl+Shift+Alt+F diagnostics box is not, so the keystroke
    /// continues to the text box.
    /// </summary>
    private void OnEditorTextBoxKeyDown(object sender, KeyEventArgs e)
    {
      String key = "";

      key += e.Control ? "Ctrl+" : "";
      key += e.Shift ? "Shift+" : "";
      key += e.Alt ? "Alt+" : "";
      key += Char.ToUpper((char)e.KeyCode);

      switch (key)
      {
        case "Ctrl+B":
          ToggleFontStyle(editorTextBox, System.Drawing.FontStyle.Bold);
          e.Handled = true;
          break;
        case "Ctrl+I":
          ToggleFontStyle(editorTextBox, System.Drawing.FontStyle.Italic);
          e.Handled = true;
          break;
        case "Ctrl+U":
          ToggleFontStyle(editorTextBox, System.Drawing.FontStyle.Underline);
          e.Handled = true;
          break;
        case "Ctrl+Shift+Alt+F":
          System.Windows.Forms.MessageBox.Show(
            "Version: " + Settings.Version + "\n"
            + "CacheDir: " + Settings.CacheDir + "\n"
            + "LogsDir: " + Settings.LogsDir);
          break;
      }
    }

    /// <summary>
    /// A null SelectionFont means the selection mixes fonts; the toolbar is then left as it was
    /// rather than made to show one font.
    /// </summary>
    private void OnEditorTextBoxSelectionChanged(object sender, EventArgs e)
    {
      if (editorTextBox.SelectionFont == null)
      {
        return;
      }

      UpdateStyleInputs();
    }

    /// <summary>
    /// Shows a remaining-characters hint only when a real limit is set, since zero or less and
    /// Int32.MaxValue both mean no limit. Example: MaxLength 1000 and 800 characters leave 200, and
    /// 0.2 &lt; 0.25 shows "200 characters left"; at 700 characters 0.3 clears the label.
    /// </summary>
    private void OnEditorTextBoxTextChanged(object sender, EventArgs e)
    {
      Dirty = true;

      if ((editorTextBox.MaxLength <= 0) || (editorTextBox.MaxLength == Int32.MaxValue))
      {
        return;
      }

      try
      {
        int length = editorTextBox.TextLength;
        int remaining = Math.Max(0, editorTextBox.MaxLength - length);
        if ((remaining / (double)editorTextBox.MaxLength) < 0.25)
        {
          CharacterCount.Content = remaining.ToString() + " characters left";
        }
        else
        {
          CharacterCount.Content = "";
        }
      }
      catch (Exception error)
      {
        Logger.Error("Error getting remaining characters.", error);
      }
    }
    #endregion EditorTextBox

    /// <summary>
    /// Syncs the toolbar with the selection: button images through the On and Off resources, the
    /// font and size drop-downs, the colour pickers, the strikethrough check and the alignment
    /// checks. Everything sits in one try block, so the first failure, such as a null
    /// SelectionFont, skips all later updates.
    /// </summary>
    private void UpdateStyleInputs()
    {
      try
      {
        if ((editorTextBox.SelectionFont.Style & System.Drawing.FontStyle.Bold) != 0)
        {
          boldButton.Content = FindResource("BoldOn");
        }
        else
        {
          boldButton.Content = FindResource("BoldOff");
        }

        if ((editorTextBox.SelectionFont.Style & System.Drawing.FontStyle.Italic) != 0)
        {
          italicButton.Content = FindResource("ItalicOn");
        }
        else
        {
          italicButton.Content = FindResource("ItalicOff");
        }

        if ((editorTextBox.SelectionFont.Style & System.Drawing.FontStyle.Underline) != 0)
        {
          underlineButton.Content = FindResource("UnderlineOn");
        }
        else
        {
          underlineButton.Content = FindResource("UnderlineOff");
        }

        SelectFontByName(editorTextBox.SelectionFont.Name);

        SelectFontSize(editorTextBox.SelectionFont.Size);

        SelectFontColor(editorTextBox.SelectionColor, editorTextBox.SelectionBackColor);

        StrikethroughMenuItem.IsChecked = (editorTextBox.SelectionFont.Style & System.Drawing.FontStyle.Strikeout) != 0;

        if (editorTextBox.SelectionAlignment == System.Windows.Forms.HorizontalAlignment.Left)
        {
          LeftAlignMenuItem.IsChecked = true;
          CenterAlignMenuItem.IsChecked = false;
          RightAlignMenuItem.IsChecked = false;
        }
        else if (editorTextBox.SelectionAlignment == System.Windows.Forms.HorizontalAlignment.Center)
        {
          LeftAlignMenuItem.IsChecked = false;
          CenterAlignMenuItem.IsChecked = true;
          RightAlignMenuItem.IsChecked = false;
        }
        else if (editorTextBox.SelectionAlignment == System.Windows.Forms.HorizontalAlignment.Right)
        {
          LeftAlignMenuItem.IsChecked = false;
          CenterAlignMenuItem.IsChecked = false;
          RightAlignMenuItem.IsChecked = true;
        }
      }
      catch (Exception e)
      {
        Logger.Error("Error updating style inputs.", e);
      }
    }

    #region AttachmentsListView
    private void OnAttachmentsListViewOpenMenuItemClick(object sender, RoutedEventArgs e)
    {
      Attachment attachment = attachmentsListView.SelectedItem as Attachment;
      OpenAttachment(attachment);
    }

    private void OnAttachmentsListViewRemoveMenuItemClick(object sender, RoutedEventArgs e)
    {
      RemoveSelectedAttachments();
    }

    /// <summary>
    /// Remove is available only while at least one attachment is selected.
    /// </summary>
    private void OnAttachmentsListViewContextMenuOpened(object sender, RoutedEventArgs e)
    {
      RemoveMenuItem.IsEnabled = attachmentsListView.SelectedItems.Count > 0;
    }

    /// <summary>
    /// Delete removes every selected attachment; Return opens only the primary selected one.
    /// </summary>
    private void OnAttachmentsListViewKeyDown(object sender, System.Windows.Input.KeyEventArgs e)
    {
      if (e.Key == System.Windows.Input.Key.Delete)
      {
        RemoveSelectedAttachments();
      }
      else if (e.Key == System.Windows.Input.Key.Return)
      {
        Attachment attachment = attachmentsListView.SelectedItem as Attachment;
        OpenAttachment(attachment);
      }
    }

    private void OnAttachmentsListViewDrop(object sender, DragEventArgs e)
    {
      var files = GetFilesFromDrop(null, e);
      AddAttachments(files);
    }

    /// <summary>
    /// The handler expects sender to be the ListViewItem itself, with the Attachment as its
    /// Content.
    /// </summary>
    private void OnAttachmentsListViewDoubleClick(object sender, System.Windows.Input.MouseButtonEventArgs e)
    {
      Attachment attachment = (Attachment)((ListViewItem)sender).Content;
      OpenAttachment(attachment);
    }

    /// <summary>
    /// Sorts ascending by the clicked column, using the header text as the property name, except
    /// that "Attachment" maps to "Name". The padding header after the last column is ignored.
    /// </summary>
    private void OnAttachmentsListViewColumnHeaderClicked(object sender, RoutedEventArgs e)
    {
      GridViewColumnHeader headerClicked = e.OriginalSource as GridViewColumnHeader;

      if ((headerClicked != null) && (headerClicked.Role != GridViewColumnHeaderRole.Padding))
      {
        string sortBy = headerClicked.Column.Header as string;
        if (sortBy == "Attachment")
        {
          sortBy = "Name";
        }

        SortAttachments(sortBy, ListSortDirection.Ascending);
      }
    }

    /// <summary>
    /// Clears the earlier sort first, so the list is sorted by one key only.
    /// </summary>
    private void SortAttachments(string sortBy, ListSortDirection direction)
    {
      ICollectionView collectionView = CollectionViewSource.GetDefaultView(attachmentsListView.Items);
      collectionView.SortDescriptions.Clear();
      SortDescription sortDescription = new SortDescription(sortBy, direction);
      collectionView.SortDescriptions.Add(sortDescription);
      collectionView.Refresh();
    }

    /// <summary>
    /// Opens an attachment with the program associated with its file. A file already on disk is
    /// started at once. A missing file is fetched through the provider, and the same callback then
    /// starts it once retrieval completes. Without a provider, the user sees an error instead.
    /// </summary>
    private void OpenAttachment(Attachment attachment)
    {
      // Return or Open with no attachment selected has nothing to open.
      if (attachment == null)
      {
        return;
      }

      // Shared by the immediate path and the asynchronous retrieval path, so both open the file
      // the same way from attachment.LocalFile.
      RetrieveComplete retrieveComplete = () =>
      {
        Logger.Info("Opening local file \"" + attachment.LocalFile + "\".");

        var file = new FileInfo(attachment.LocalFile);
        var info = new ProcessStartInfo();
        info.FileName = file.FullName;
        info.WindowStyle = ProcessWindowStyle.Normal;
        var process = new Process();
        process.StartInfo = info;
        process.Start();
      };

      if ((attachment.LocalFile == null) || (!File.Exists(attachment.LocalFile)))
      {
        if (AttachmentProvider == null)
        {
          Error("No attachment provider.", null);
          return;
        }

        try
        {
          // The file is downloaded again when there is no local path, the local copy is gone or
          // the hashes differ. Otherwise the existing local copy is opened.
          if ((attachment.LocalFile == null) || (!File.Exists(attachment.LocalFile)) || (attachment.LocalHash != attachment.RemoteHash))
          {
            Logger.Info("Downloading attachment \"" + attachment.Name + "\".");
            AttachmentProvider.RetrieveAsync(attachment, retrieveComplete);
          }
          else
          {
            Logger.Info("Attachment \"" + attachment.Name + "\" already downloaded.");
            retrieveComplete();
          }
        }
        catch (Exception error)
        {
          Error("Error downloading attachment.", error);
        }
      }
      else
      {
        retrieveComplete();
      }
    }

    /// <summary>
    /// Evaluates one formula for one symbol through a new BelreVo_APIClass. An empty symbol, a
    /// thrown error or a null result gives null, and ExecuteFQL then leaves that token in the text.
    /// Any other result is returned through ToString.
    /// </summary>
    private string GetFQLValue(string symbol, string fql)
    {
      if (String.IsNullOrEmpty(symbol))
      {
        Logger.Info("No symbol, can not evaluate FQL.");
        return null;
      }

      var api = new BelreVo_APIClass();

      object result = null;

      try
      {
        Logger.Debug("Trying to evalute \"" + fql + "\" for symbol \"" + symbol + "\".");
        object[] error = null;
        result = api.FetchData(symbol, fql, ref error);
      }
      catch (Exception e)
      {
        Logger.Error("Error executing FQL.", e);
        return null;
      }

      if (result == null)
      {
        Logger.Info("No FQL result for \"" + fql + "\" (\"" + symbol + "\").");
        return null;
      }

      Logger.Info("FQL result for \"" + fql + "\" (\"" + symbol + "\") is \"" + result + "\".");

      return result.ToString();
    }

    private string GetWord(string input, int position)
    {
      if (position >= input.Length)
      {
        return null;
      }

      char ch = input[position];

      int start = 0;
      int end = input.Length;

      for (int index = position; index > 0; --index)
      {
        char incr = input[index];
        if ((incr == ' ') || (incr == '\n'))
        {
          start = index;
          break;
        }
      }

      for (int index = position; index < input.Length; ++index)
      {
        char incr = input[index];
        if ((incr == ' ') || (incr == '\n'))
        {
          end = index;
          break;
        }
      }

      return input.Substring(start, end - start).Replace("\n", "").Trim();
    }

    #endregion AttachmentsListView
  }
}
