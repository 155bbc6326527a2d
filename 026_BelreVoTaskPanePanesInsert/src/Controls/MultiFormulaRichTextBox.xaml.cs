/*
 * Hosts a variable number of formula editors stacked one per row in a grid and presents them as a
 * single editor. Reset rebuilds the child FormulaRichTextBox set only when the requested count
 * differs, and copies the cached parser, screening, escaping and lock settings onto each new
 * child. Most commands are applied to every child in row order. Indexed and list-based calls
 * target specific children after a count check, and single-value getters throw unless exactly one
 * child exists. Child output and preview-queued events are forwarded as they are, while selection
 * is merged across all children before it is raised from this control.
 */
using BelreVo.TaskPane.Panes.Insert.ViewModels;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;

namespace BelreVo.TaskPane.Panes.Insert.Controls
{
  public partial class MultiFormulaRichTextBox : UserControl, IMultiFormulaTextEditor, IFormulaTextEditor, IDisposable
  {
    /// <summary>
    /// Reset(1) has to run after InitializeComponent, because it reads RichTextBoxContainer, which
    /// is created when the XAML loads.
    /// </summary>
    public MultiFormulaRichTextBox()
    {
      InitializeComponent();
      Reset(1);
    }

    public void Reset(int count)
    {
      UpdateFormulaTextEditorCount(count);
    }

    /// <summary>
    /// Count reads TextEditors directly, so it assumes the list has already been built, unlike
    /// ExecuteOnAllTextEditors, which skips a null list.
    /// </summary>
    public int Count { get { return TextEditors.Count; } }
    private List<IFormulaTextEditor> TextEditors { get; set; }

    private void ExecuteOnAllTextEditors(Action<IFormulaTextEditor> action)
    {
      if (TextEditors != null)
      {
        foreach (var editor in TextEditors)
        {
          action(editor);
        }
      }
    }

    /// <summary>
    /// ANDs the predicate over the editors in row order. With returnOnFalse true it stops at the
    /// first false, and later editors are not called. With false every editor is called. For
    /// results true, false, true it calls all three and returns false. A null or empty list throws
    /// instead of returning true.
    /// </summary>
    private bool GetBoolValueOnAllTextEditors(Func<IFormulaTextEditor, bool> func, bool returnOnFalse)
    {
      if (TextEditors != null && TextEditors.Count > 0)
      {
        var allTrue = true;
        foreach (var editor in TextEditors)
        {
          var res = func(editor);
          if (!res)
          {
            allTrue = false;

            if (returnOnFalse)
            {
              return false;
            }
          }
        }

        return allTrue;
      }

      throw new ApplicationException("No FormulaTextEditors to get value");
    }

    /// <summary>
    /// Compares against the grid's child count, which matches TextEditors because both are filled
    /// together in UpdateFormulaTextEditorCount.
    /// </summary>
    private void CheckFormulaTextEditorCountEqual(int count)
    {
      if (count != RichTextBoxContainer.Children.Count)
      {
        throw new ApplicationException("FormulaTextEditor count does not match");
      }
    }

    /// <summary>
    /// Used for index-based calls: editorIndex 2 passes only when at least 3 editors exist.
    /// </summary>
    private void CheckFormulaTextEditorCountAtLeast(int count)
    {
      if (count > RichTextBoxContainer.Children.Count)
      {
        throw new ApplicationException("FormulaTextEditor count is not enough");
      }
    }

    /// <summary>
    /// When the count already matches, it returns early, so existing editors keep their text and
    /// undo state. Any other count discards every editor and builds fresh ones.
    /// </summary>
    private void UpdateFormulaTextEditorCount(int count)
    {
      if (count == RichTextBoxContainer.Children.Count)
      {
        return;
      }

      // Detaches the forwarding handlers from the old editors and disposes them before they leave
      // the grid.
      Dispose();
      RichTextBoxContainer.Children.Clear();
      RichTextBoxContainer.RowDefinitions.Clear();
      TextEditors = new List<IFormulaTextEditor>();

      for(var i = 0; i < count; ++i)
      {
        var editor = new FormulaRichTextBox();
        // The cached values come from the setter-only properties, so editors built later inherit
        // settings made before the rebuild.
        editor.Parser = _parser;
        editor.IsScreening = _isScreening;
        editor.IsExcelEscaped = _isExcelEscaped;
        editor.IsLocked = _isLocked;
        // Each editor gets its own row, with row index equal to its list index.
        RichTextBoxContainer.RowDefinitions.Add(new RowDefinition());
        Grid.SetRow(editor, i);
        RichTextBoxContainer.Children.Add(editor);
        TextEditors.Add(editor);

        // The event arguments are dropped because OnSelectionChanged recomputes the merged
        // selection from all editors.
        editor.SelectionChanged += (o, e) => OnSelectionChanged();
        editor.OutputChanged += OnOutputChanged;
        editor.PreviewQueuedChanged += OnPreviewQueuedChanged;
      }
    }

    #region Helpers

    /// <summary>
    /// The constructor removes the given delegate from SelectionChanged and Dispose adds it back.
    /// Passing the event's current delegate removes every subscriber, so OnSelectionChanged raises
    /// nothing inside the using block.
    /// </summary>
    private class SelectionChangeSuspender : IDisposable
    {
      public MultiFormulaRichTextBox RichTextBox { get; set; }
      public EventHandler<FqlCodeSelectEventArgs> EventHandler { get; set; }

      public SelectionChangeSuspender(MultiFormulaRichTextBox richTextBox, EventHandler<FqlCodeSelectEventArgs> eventHandler)
      {
        RichTextBox = richTextBox;
        EventHandler = eventHandler;
        richTextBox.SelectionChanged -= EventHandler;
      }

      public void Dispose()
      {
        RichTextBox.SelectionChanged += EventHandler;
      }
    }

    #endregion

    #region Implement IFormulaTextEditor

    /// <summary>
    /// Collects the code blocks from every editor and counts the editors whose selection is a
    /// prompt. If only some are prompts, for example 2 of 3, no event is raised. With 0 or 3
    /// prompts the merged selection is published.
    /// </summary>
    private void OnSelectionChanged()
    {
      var selectedCount = 0;
      var fqlList = new List<FqlCodeBlock>();
      foreach (var editor in TextEditors)
      {
        fqlList.AddRange(editor.Selection.FqlCodeBlocks);
        if (editor.Selection.IsPrompt)
        {
          selectedCount++;
        }
      }

      // Some selected, some not selected
      if (selectedCount > 0 && selectedCount < TextEditors.Count)
      {
        return;
      }

      var selection = new FormulaSelection();
      TextRange singleTextRange = null;
      // A text range is passed on only for a single editor. With several editors the merged
      // selection carries the code blocks alone.
      if (TextEditors.Count == 1)
      {
        singleTextRange = TextEditors[0].Selection.Range;
      }

      selection.UpdateSelection(singleTextRange, fqlList);

      if (SelectionChanged != null)
      {
        SelectionChanged(this, new FqlCodeSelectEventArgs(selection));
      }
    }

    /// <summary>
    /// Targets one editor by index; the check requires Count to be at least editorIndex + 1.
    /// </summary>
    public void ReplaceSelectedFormulas(int editorIndex, int index, string text)
    {
      CheckFormulaTextEditorCountAtLeast(editorIndex + 1);
      TextEditors[editorIndex].ReplaceSelectedFormulas(index, text);
    }

    /// <summary>
    /// Needs exactly one string per editor; a mismatch throws before any editor is changed.
    /// </summary>
    public void SetText(List<string> text)
    {
      CheckFormulaTextEditorCountEqual(text.Count);
      for (var i = 0; i < TextEditors.Count; ++i)
      {
        TextEditors[i].SetText(text[i]);
      }
    }

    public void SetFqlCode(int editorIndex, string text)
    {
      CheckFormulaTextEditorCountAtLeast(editorIndex + 1);
      TextEditors[editorIndex].SetFqlCode(text);
    }

    public void SetFqlCode(List<string> text)
    {
      CheckFormulaTextEditorCountEqual(text.Count);
      for (var i = 0; i < TextEditors.Count; ++i)
      {
        TextEditors[i].SetFqlCode(text[i]);
      }
    }

    /// <summary>
    /// Returns one entry per editor, in row order.
    /// </summary>
    public List<string> FullTexts
    {
      get
      {
        var allFullText = new List<string>();
        foreach (var editor in TextEditors)
        {
          allFullText.Add(editor.FullText);
        }

        return allFullText;
      }
    }

    public List<string> FqlTexts
    {
      get
      {
        var allFqlText = new List<string>();
        foreach (var editor in TextEditors)
        {
          allFqlText.Add(editor.FqlText);
        }

        return allFqlText;
      }
    }

    public List<FqlCodeGroup> AllContents
    {
      get
      {
        var allContents = new List<FqlCodeGroup>();
        foreach (var editor in TextEditors)
        {
          allContents.Add(editor.Contents);
        }

        return allContents;
      }
    }

    private ICodeParser _parser;
    /// <summary>
    /// Setter-only; the value is cached so editors created by a later Reset receive it.
    /// </summary>
    public ICodeParser Parser { 
      set {
        _parser = value;
        ExecuteOnAllTextEditors(editor => { editor.Parser = value; });
      }
    }

    private bool _isExcelEscaped;
    public bool IsExcelEscaped { 
      set { 
        _isExcelEscaped = value;
        ExecuteOnAllTextEditors(editor => { editor.IsExcelEscaped = value; });
      } 
    }

    private bool _isScreening;
    public bool IsScreening
    {
      set
      {
        _isScreening = value;
        ExecuteOnAllTextEditors(editor => { editor.IsScreening = value; });
      }
    }

    /// <summary>
    /// True only when every editor reports a single code; it stops at the first editor that does
    /// not.
    /// </summary>
    public bool IsSingleCode
    {
      get
      {
        return GetBoolValueOnAllTextEditors(editor => editor.IsSingleCode, true);
      }
    }

    public bool IsSingleSelection
    {
      get
      {
        return GetBoolValueOnAllTextEditors(editor => editor.IsSingleSelection, true);
      }
    }

    /// <summary>
    /// Defined only for exactly one editor; any other count throws NotImplementedException.
    /// </summary>
    public FqlCodeGroup Contents
    {
      get
      {
        if (Count != 1)
        {
          throw new NotImplementedException("Contents not imeplemented for multiple Text Editors");
        }

        return TextEditors[0].Contents;
      }
    }

    public FormulaSelection Selection
    {
      get
      {
        if (Count != 1)
        {
          throw new NotImplementedException("Selection not imeplemented for multiple Text Editors");
        }

        return TextEditors[0].Selection;
      }
    }

    /// <summary>
    /// Flattens the code blocks of all editors into one list, in row order.
    /// </summary>
    public List<FqlCodeBlock> AllCodes
    {
      get
      {
        var allCodes = new List<FqlCodeBlock>();
        foreach (var editor in TextEditors)
        {
          allCodes.AddRange(editor.AllCodes);
        }

        return allCodes;
      }
    }

    public List<FqlCodeBlock> AllSelection
    {
      get
      {
        var allSelection = new List<FqlCodeBlock>();
        foreach (var editor in TextEditors)
        {
          allSelection.AddRange(editor.AllSelection);
        }

        return allSelection;
      }
    }

    public bool IsValid
    {
      get
      {
        return GetBoolValueOnAllTextEditors(editor => editor.IsValid, true);
      }
    }

    public bool IsValidFql
    {
      get
      {
        return GetBoolValueOnAllTextEditors(editor => editor.IsValidFql, true);
      }
    }

    public string FullText
    {
      get
      {
        if (Count != 1)
        {
          throw new NotImplementedException("FullText not imeplemented for multiple Text Editors");
        }

        return TextEditors[0].FullText;
      }
    }

    public string FqlText
    {
      get
      {
        if (Count != 1)
        {
          throw new NotImplementedException("FqlText not imeplemented for multiple Text Editors");
        }

        return TextEditors[0].FqlText;
      }
    }

    /// <summary>
    /// The child selection changes happen while the suspender is active, so listeners get one
    /// merged event afterwards instead of one per editor.
    /// </summary>
    public void SelectDefaultCode(List<string> skipOnEditCodes)
    {
      using (var suspend = new SelectionChangeSuspender(this, SelectionChanged))
      {
        ExecuteOnAllTextEditors(editor => { editor.SelectDefaultCode(skipOnEditCodes); });
      }

      OnSelectionChanged();
    }

    public void SelectFqlCode(FqlCodeBlock fqlCodeBlock)
    {
      using (var suspend = new SelectionChangeSuspender(this, SelectionChanged))
      {
        ExecuteOnAllTextEditors(editor => { editor.SelectFqlCode(fqlCodeBlock); });
      }

      OnSelectionChanged();
    }

    public void SelectFqlCodeText(FqlCodeBlock fqlCodeBlock, string text)
    {
      using (var suspend = new SelectionChangeSuspender(this, SelectionChanged))
      {
        ExecuteOnAllTextEditors(editor => { editor.SelectFqlCodeText(fqlCodeBlock, text); });
      }

      OnSelectionChanged();
    }

    public void SelectFqlPortion()
    {
      using (var suspend = new SelectionChangeSuspender(this, SelectionChanged))
      {
        ExecuteOnAllTextEditors(editor => { editor.SelectFqlPortion(); });
      }

      OnSelectionChanged();
    }

    public void SelectText(TextRange text)
    {
      using (var suspend = new SelectionChangeSuspender(this, SelectionChanged))
      {
        ExecuteOnAllTextEditors(editor => { editor.SelectText(text); });
      }

      OnSelectionChanged();
    }

    /// <summary>
    /// With no editor index, the same formula index and text are applied to every editor.
    /// </summary>
    public void ReplaceSelectedFormulas(int index, string text)
    {
      ExecuteOnAllTextEditors(editor => { editor.ReplaceSelectedFormulas(index, text); });
    }

    public void ReplaceSelectedText(string text)
    {
      ExecuteOnAllTextEditors(editor => { editor.ReplaceSelectedText(text); });
    }

    public void ClearSelectedText()
    {
      ExecuteOnAllTextEditors(editor => { editor.ClearSelectedText(); });
    }

    public void InsertFormula(string text)
    {
      ExecuteOnAllTextEditors(editor => { editor.InsertFormula(text); });
    }

    public void SetText(string text)
    {
      ExecuteOnAllTextEditors(editor => { editor.SetText(text); });
    }


    public void SetPrefixSuffix(string prefix, string suffix)
    {
      ExecuteOnAllTextEditors(editor => { editor.SetPrefixSuffix(prefix, suffix); });
    }

    public void SetFqlCode(string text)
    {
      ExecuteOnAllTextEditors(editor => { editor.SetFqlCode(text); });
    }

    /// <summary>
    /// Passes false so every editor performs its replacement even after one returns false. The
    /// result is true only if all editors return true, and it throws when there are no editors.
    /// </summary>
    public bool ReplaceText(Dictionary<string, string> replacementDictionary)
    {
      return GetBoolValueOnAllTextEditors(editor => editor.ReplaceText(replacementDictionary), false);
    }

    public bool ReplaceText(List<Tuple<string, string>> replacementDictionary)
    {
      return GetBoolValueOnAllTextEditors(editor => editor.ReplaceText(replacementDictionary), false);
    }

    public void AppendOperator(string op)
    {
      ExecuteOnAllTextEditors(editor => { editor.AppendOperator(op); });
    }

    public event EventHandler<FqlCodeSelectEventArgs> SelectionChanged;
    public event EventHandler OutputChanged;
    public event EventHandler<IsPreviewQueuedEventArgs> PreviewQueuedChanged;

    /// <summary>
    /// Forwards the child editor as sender, not this control.
    /// </summary>
    private void OnOutputChanged(object sender, EventArgs eventArgs)
    {
      if (OutputChanged != null)
        OutputChanged(sender, eventArgs);
    }

    private void OnPreviewQueuedChanged(object sender, IsPreviewQueuedEventArgs eventArgs)
    {
      if (PreviewQueuedChanged != null)
      {
        PreviewQueuedChanged(sender, eventArgs);
      }
    }

    public void Undo()
    {
      ExecuteOnAllTextEditors(editor => { editor.Undo(); });
    }

    public void Redo()
    {
      ExecuteOnAllTextEditors(editor => { editor.Redo(); });
    }

    public void PrepareForWrap()
    {
      ExecuteOnAllTextEditors(editor => { editor.PrepareForWrap(); });
    }

    public void ResetUndoStack()
    {
      ExecuteOnAllTextEditors(editor => { editor.ResetUndoStack(); });
    }

    public void SetFocus()
    {
      ExecuteOnAllTextEditors(editor => { editor.SetFocus(); });
    }

    private bool _isLocked;
    public bool IsLocked
    {
      set
      {
        _isLocked = value;
        ExecuteOnAllTextEditors(editor => { editor.IsLocked = value; });
      }
    }

    public void ResetLogging()
    {
      ExecuteOnAllTextEditors(editor => { editor.ResetLogging(); });
    }

    /// <summary>
    /// Unhooks the output and preview forwarding from each child and disposes it. The editors stay
    /// in TextEditors and in the grid until UpdateFormulaTextEditorCount clears them.
    /// </summary>
    public void Dispose()
    {
      ExecuteOnAllTextEditors(editor => 
      { 
        editor.OutputChanged -= OnOutputChanged;
        editor.PreviewQueuedChanged -= OnPreviewQueuedChanged;
        editor.Dispose();
      });
    }
    #endregion
  }


}
