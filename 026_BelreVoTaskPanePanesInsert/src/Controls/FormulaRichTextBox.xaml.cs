/*
 * Hosts a WPF RichTextBox that edits one formula. The assigned ICodeParser splits the text into a
 * grey prefix, an editable FQL portion, a grey suffix and hidden ranges, and FqlCodeParser then
 * parses the FQL portion into code blocks that are colored, bolded and italicized. Raw TextChanged
 * and SelectionChanged events are forwarded to BufferedEventFirer instances, whose handlers
 * reparse the text, save undo states and recompute the shared FormulaSelection. Keyboard and
 * text-input previews keep edits inside the FQL portion and step the caret over hidden text. Focus
 * handlers switch between the native selection and a painted highlight with a fake caret, and
 * decide when OutputChanged is raised.
 */
using System;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Markup;
using System.Windows.Media;
using System.Windows.Threading;
using BelreVo.Utilities.Atlas;

using TPLogger = BelreVo.TaskPane.Lib.TPLogger;
using Globals = BelreVo.TaskPane.Lib.Globals;
using BelreVo.TaskPane.Panes.Insert.ViewModels;
using BelreVo.TaskPane.Panes.Detail;

namespace BelreVo.TaskPane.Panes.Insert.Controls
{
    /// <summary>
    /// Parse the FQL Code out of a RichTextBox and format the output such that
    /// The text in a function declaration is colored.  Nested Functions
    /// are colored differently from the outer-most function.
    /// </summary>
    public partial class FormulaRichTextBox : UserControl, IFormulaTextEditor, IDisposable
    {

        #region Input Properties

        /// <summary>
        /// Gets or sets the parser implementation responsible for deconstructing the source text.
        /// </summary>
        /// <remarks>
        /// You need to explicitly assign an implementor of ICodeParser.
        /// </remarks>
        public ICodeParser Parser { private get; set; }

        /// <summary>
        /// Copied into the FqlCodeParser before each parse in UpdateSections, so a change takes
        /// effect on the next text change or repaint.
        /// </summary>
        public bool IsExcelEscaped { private get; set; }
        
        /// <summary>
        /// Passed to FqlCodeBlockValidator.Validate after each parse and to
        /// LimitCodesForMultiSelection whenever the selection is recomputed.
        /// </summary>
        public bool IsScreening { private get; set; }

        /// <summary>
        /// Result of the last parse of the FQL portion. The constructor's first highlighting pass
        /// already sets it, because an empty box takes the failure path, which stores an empty
        /// FqlCodeGroup instead of null.
        /// </summary>
        public FqlCodeGroup Contents
        {
            get; set;
        }

        #endregion

        #region Output Properties
        /// <summary>
        /// One FormulaSelection instance for the control's lifetime; UpdateEditRange updates it in
        /// place, so callers holding the Selection reference see each change.
        /// </summary>
        private readonly FormulaSelection _selection = new FormulaSelection();
        
        public FormulaSelection Selection
        {
            get
            {
                return _selection;
            }
        }

        /// <summary>
        /// Counts entries in CodeTree, not CodeList, which ApplyFormatting and the validity checks
        /// walk instead.
        /// </summary>
        public bool IsSingleCode { 
            get {
                return Contents !=null && Contents.CodeTree != null && Contents.CodeTree.Count == 1;
            }
        }

        public bool IsSingleSelection
        {
            get {
                return Selection != null && Selection.IsSingleCode;
            }
        }

        public List<FqlCodeBlock> AllCodes {
            get {
                return Contents.CodeList;
            }
        }

        public List<FqlCodeBlock> AllSelection {
            get {
                return Selection.FqlCodeBlocks;
            }
        }

        /// <summary>
        /// Set by UpdateSections: true when Parser split the text, false after MarkSectionsInvaild;
        /// it gates the repaint and GetFqlCodeBlocks.
        /// </summary>
        public bool IsValid
        {
            get; set;
        }

        /// <summary>
        /// Stricter than IsValid: it is also false when the parse reported mismatches or any block
        /// in CodeList is flagged InvalidFqlCode.
        /// </summary>
        public bool IsValidFql
        {
            get; set;
        }

        #endregion

        #region Properties

        /// <summary>
        /// Range the sections are parsed from, chosen by GetTextRange; FullText reads it, so its
        /// value only changes at the next UpdateSections.
        /// </summary>
        private TextRange TextRange
        {
            get; set;
        }

        /// <summary>
        /// The prefix, FQL and suffix ranges all come from Parser.ParseTextRange and are cleared
        /// together by MarkSectionsInvaild, so code that edits through them checks for null first.
        /// </summary>
        private TextRange EqFdsPrefix
        {
            get; set;
        }

        private TextRange FqlPortion
        {
            get; set;
        }

        private TextRange EqFdsSuffix
        {
            get; set;
        }

        /// <summary>
        /// Ranges drawn almost invisible by HideRange; caret navigation, SelectedVisibleText and
        /// copying skip over them.
        /// </summary>
        private List<TextRange> HiddenPortions
        {
            get; set;
        }

        /// <summary>
        /// Each state holds the full text and the FQL text. The top of UndoStack is the state
        /// currently shown, which is why undoing needs at least two entries.
        /// </summary>
        private Stack<UndoState> UndoStack = new Stack<UndoState>();

        private Stack<UndoState> RedoStack = new Stack<UndoState>();

        /// <summary>
        /// Second parsing stage, applied only to the FQL portion that the assigned Parser isolates.
        /// </summary>
        private readonly FqlCodeParser _formulaParser = new FqlCodeParser();

        private readonly XmlLanguage EnglishLanguage = XmlLanguage.GetLanguage("en-us");
        private readonly SolidColorBrush BackgroundTextColorBrush = new SolidColorBrush(Color.FromRgb(150, 150, 150));
        private readonly SolidColorBrush ErrorColorBrush = new SolidColorBrush(Colors.Red);
        private readonly SolidColorBrush FormulaColorBrush = new SolidColorBrush(Colors.Black);
        private readonly SolidColorBrush TransparentBrush = new SolidColorBrush(Colors.Transparent);
        private readonly SolidColorBrush SelectionHighlightBrush = new SolidColorBrush(Colors.LightBlue);
        /// <summary>
        /// The open and close parentheses of each block take the next brush from this cycler.
        /// ApplyFormatting resets it before every pass, so the colors do not depend on how many
        /// passes have already run.
        /// </summary>
        private readonly ColorBrushCycler FunctionColorCycler = new ColorBrushCycler(new List<SolidColorBrush>
                                                                                       {
                                                                                           new SolidColorBrush(Color.FromRgb(0x00, 0x66, 0xCC)),
                                                                                           new SolidColorBrush(Color.FromRgb(0x33, 0x99, 0xCC)),
                                                                                           new SolidColorBrush(Color.FromRgb(0xFF, 0x00, 0xFF)),
                                                                                           new SolidColorBrush(Color.FromRgb(0x99, 0x66, 0x33)),
                                                                                           new SolidColorBrush(Color.FromRgb(0x99, 0xCC, 0x33)),
                                                                                           new SolidColorBrush(Color.FromRgb(0xFF, 0x99, 0x00))
                                                                                       });

        /// <summary>
        /// _clickDelay, _timer and _clickCount defer the double-click action until the timer ticks,
        /// so that a third click arriving in time cancels it.
        /// </summary>
        private readonly TimeSpan _clickDelay = TimeSpan.FromMilliseconds(200);
        private readonly DispatcherTimer _timer = new DispatcherTimer();
        private int _clickCount = 0;

        /// <summary>
        /// Text of the last selection reported through SelectionChanged; HandleSelectionChange
        /// raises the event only when the new text differs.
        /// </summary>
        private string _selectedCodeText;

        /// <summary>
        /// Backing field for IsOutputChangeSuspended, which the focus handlers set to true on focus
        /// and to false on focus loss.
        /// </summary>
        private bool _isOutputChangeSuspended;

        /// <summary>
        /// True when a text change arrived while output was suspended, so OutputChanged is held
        /// back until Enter or focus loss.
        /// </summary>
        private bool _isPreviewQueued;

        /// <summary>
        /// For all three buffers, the raw event forwarders call FireEvent, while programmatic edits
        /// call FlushEvent before they read the reparsed sections or the recomputed selection.
        /// </summary>
        private BufferedEventFirer BufferedTextChangedEventFirer
        {
            get; set;
        }

        private BufferedEventFirer BufferedSelectionChangedEventFirer
        {
            get; set;
        }

        private BufferedEventFirer BufferedSaveUndoEventFirer
        {
            get; set;
        }

        #endregion

        #region Events

        /// <summary>
        /// Raised by HandleSelectionChange only when the selected text differs from the last
        /// reported text.
        /// </summary>
        public event EventHandler<FqlCodeSelectEventArgs> SelectionChanged;

        /// <summary>
        /// Raised by TriggerOutputChanged and IsOutputChangeSuspended only when no preview is
        /// queued.
        /// </summary>
        public event EventHandler OutputChanged;

        /// <summary>
        /// Raised on every TriggerOutputChanged call and on every real change of
        /// IsOutputChangeSuspended, carrying the current queued flag.
        /// </summary>
        public event EventHandler<IsPreviewQueuedEventArgs> PreviewQueuedChanged;

        #endregion

        #region Constructor / Deconstructor

        /// <summary>
        /// Constructor
        /// </summary>
        public FormulaRichTextBox()
        {
            InitializeComponent();

            Parser = null;
            // RichTextBox_TextChanged and RichTextBox_SelectionChanged are the handlers that do
            // the work; the RichTextBox_Buffered* handlers only forward the raw events into these
            // firers.
            BufferedTextChangedEventFirer = new BufferedEventFirer(RichTextBox_TextChanged, 390);
            BufferedSelectionChangedEventFirer = new BufferedEventFirer(RichTextBox_SelectionChanged, 400);
            // Undo saves have their own buffered firer. Undo, redo and ResetUndoStack stop its
            // timer, so no pending save lands after them.
            BufferedSaveUndoEventFirer = new BufferedEventFirer(delegate { SaveUndoStateNow(); }, 1000);

            IsVisibleChanged += RichTextBox_IsVisibleChanged;

            // Starts in painted-highlight mode because the box does not have keyboard focus yet.
            UseBackgroundHighlight = true;

            // Runs the first parse. With an empty box this takes the failure path in
            // UpdateSections and leaves Contents as an empty group.
            UpdateFunctionHighlighting();

            // Assigned after the first pass, because the failure path of that pass sets
            // HiddenPortions to null through MarkSectionsInvaild.
            HiddenPortions = new List<TextRange>();
        }

        /// <summary>
        /// The Conditional attribute removes every call to this method unless the
        /// DEBUG_FORMULA_TEXT_BOX symbol is defined.
        /// </summary>
        [Conditional("DEBUG_FORMULA_TEXT_BOX")]
        private void PrintDebugInfo(string message)
        {
            TPLogger.Info(message);
        }

        /// <summary>
        /// Only sets _disposed, which makes RichTextBox_LostKeyboardFocus return at once.
        /// </summary>
        public void Dispose()
        {
            _disposed = true;
        }

        #region Text Change Suspender

        /// <summary>
        /// Detaches a TextChanged handler for the duration of a using block. In WPF, applying
        /// formatting properties raises TextChanged, so every formatting helper wraps its change in
        /// one of these; without it, coloring would trigger a reparse, which would color again.
        /// Dispose re-adds the handler unconditionally, so each instance belongs to exactly one
        /// using block.
        /// </summary>
        private class TextChangeSuspender : IDisposable
        {
            public RichTextBox RichTextBox
            {
                get; set;
            }

            public TextChangedEventHandler EventHandler
            {
                get; set;
            }

            public TextChangeSuspender(RichTextBox richTextBox, TextChangedEventHandler eventHandler)
            {
                RichTextBox = richTextBox;
                EventHandler = eventHandler;
                richTextBox.TextChanged -= EventHandler;
            }

            public void Dispose()
            {
                RichTextBox.TextChanged += EventHandler;
            }

        }

        private TextChangeSuspender GetTextChangeSuspender()
        {
            // Must pass the same delegate that is subscribed to the RichTextBox, or the removal in
            // the suspender's constructor does nothing.
            return new TextChangeSuspender(RichTextBox, RichTextBox_BufferedTextChanged);
        }

        #endregion

        #region Selection Change Suspender

        /// <summary>
        /// Same pattern for SelectionChanged. It wraps programmatic text and selection changes so
        /// the buffered selection handler is not fed intermediate positions.
        /// </summary>
        private class SelectionChangeSuspender : IDisposable
        {
            public RichTextBox RichTextBox
            {
                get; set;
            }

            public RoutedEventHandler EventHandler
            {
                get; set;
            }

            public SelectionChangeSuspender(RichTextBox richTextBox, RoutedEventHandler eventHandler)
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

        private SelectionChangeSuspender GetSelectionChangeSuspender()
        {
            return new SelectionChangeSuspender(RichTextBox, RichTextBox_BufferedSelectionChanged);
        }

        #endregion

        /// <summary>
        /// Walks every context position and overwrites textRange at the start of each Run, so the
        /// result is the content range of the last Run in the document. When no Run exists, for
        /// example in an empty document, it falls back to the whole document.
        /// </summary>
        private static TextRange GetTextRange(RichTextBox richTextBox)
        {
            TextRange textRange = null;

            for (TextPointer position = richTextBox.Document.ContentStart;
                 position != null && position.CompareTo(richTextBox.Document.ContentEnd) <= 0;
                 position = position.GetNextContextPosition(LogicalDirection.Forward))
            {
                if (position.GetPointerContext(LogicalDirection.Backward) == TextPointerContext.ElementStart &&
                    position.Parent is Run)
                {
                    Run run = position.Parent as Run;
                    textRange = new TextRange(run.ContentStart, run.ContentEnd);
                }
            }

            if (textRange == null)
            {
                textRange = new TextRange(richTextBox.Document.ContentStart, richTextBox.Document.ContentEnd);
            }

            return textRange;
        }

        /// <summary>
        /// Resets all parse results in one place; afterwards the sections are null, both validity
        /// flags are false and Contents is an empty group.
        /// </summary>
        private void MarkSectionsInvaild()
        {
            EqFdsPrefix = null;
            FqlPortion = null;
            EqFdsSuffix = null;
            HiddenPortions = null;
            IsValid = false;
            IsValidFql = false;
            Contents = new FqlCodeGroup();
        }

        /// <summary>
        /// Clears formatting, chooses the text range, splits it with Parser, parses the FQL part
        /// and sets IsValid and IsValidFql. A null Parser, whitespace-only text or a failed split
        /// colors the chosen range red and resets state through MarkSectionsInvaild; a thrown
        /// exception is logged and resets the same way.
        /// </summary>
        private void UpdateSections()
        {
            try
            {
                // Set optimistically before parsing; every failure path sets it back to false.
                IsValid = true;

                ClearFormatting();
            
                TextRange = GetTextRange(RichTextBox);

                TextRange eqFdsPrefix;
                TextRange fqlPortion;
                TextRange eqFdsSuffix;
                List<TextRange> hiddenPortions;
                // The null Parser check comes before the ParseTextRange call, and the whitespace
                // check keeps an empty box from being parsed at all.
                if (TextRange == null || TextRange.Text.Trim() == "" || Parser == null ||
                    !Parser.ParseTextRange(TextRange, out eqFdsPrefix, out fqlPortion, out eqFdsSuffix, out hiddenPortions))
                {
                    if (TextRange != null)
                    {
                        // The red is applied after ClearFormatting above, so a failed split shows
                        // the whole chosen range in the error color.
                        ColorRange(TextRange, ErrorColorBrush);
                    }

                    MarkSectionsInvaild();

                    return;
                }

                EqFdsPrefix = eqFdsPrefix;
                FqlPortion = fqlPortion;
                EqFdsSuffix = eqFdsSuffix;
                HiddenPortions = hiddenPortions;

                IsValid = true;
                IsValidFql = true;

                _formulaParser.IsExcelEscaped = IsExcelEscaped;
                // Only the FQL portion is handed to the second parser; the prefix and suffix
                // ranges are not passed to it.
                Contents = _formulaParser.ParseFqlCode(FqlPortion);

                // Validation runs on CodeList before InvalidFqlCode is read in the loop below.
                FqlCodeBlockValidator.Validate(Contents.CodeList, IsScreening);

                if (Contents.Mismatches.Count > 0)
                {
                    // This is also deemed invalid
                    IsValidFql = false;
                }
                else
                {
                    // One block flagged invalid is enough to mark the whole FQL invalid, so the
                    // loop stops at the first one.
                    foreach (FqlCodeBlock fqlCodeBlock in Contents.CodeList)
                    {
                        if (fqlCodeBlock.InvalidFqlCode)
                        {
                            IsValidFql = false;
                            break;
                        }
                    }
                }

                
            }
            catch (Exception e)
            {
                TPLogger.Error(e);

                MarkSectionsInvaild();
            }
        }

        /// <summary>
        /// Full repaint: parse, color the code blocks, grey the prefix and suffix, hide hidden
        /// ranges and redraw the background highlight. The parse runs even while the control is
        /// hidden, but the formatting does not; RichTextBox_IsVisibleChanged repeats the pass once
        /// the control becomes visible.
        /// </summary>
        private void UpdateFunctionHighlighting()
        {
            UpdateSections();

            if (!IsValid)
            {
                return;
            }

            // NOTE: When this control is not visible, several controls (e.g. RichTextBox, Canvas, etc.)
            // will return null for all positions and rectangles, making several operations fail.
            // So, bail out if we are not visible.
            if (!IsVisible) return;

            ApplyFormatting();

            // Sections outside the FQL portion are drawn grey; SetPrefixSuffix is the method that
            // rewrites them.
            ColorRange(EqFdsPrefix, BackgroundTextColorBrush);
            ColorRange(EqFdsSuffix, BackgroundTextColorBrush);

            if (HiddenPortions != null)
            {
                foreach (TextRange hiddenPortion in HiddenPortions)
                {
                    // Hiding comes after coloring because HideRange sets a transparent foreground,
                    // which has to override any code color applied earlier.
                    HideRange(hiddenPortion);
                }
            }

            UpdateEditRangeHighlight();
        }

        /// <summary>
        /// Builds the selected text one offset at a time and drops any step whose two ends both lie
        /// inside a hidden range. Steps over element boundaries give empty ranges and add nothing.
        /// When there is no selection it returns an empty string.
        /// </summary>
        public string SelectedVisibleText
        {
            get
            {
                TextRange selection = RichTextBox.Selection;
                if (selection == null)
                {
                    return "";
                }

                StringBuilder text = new StringBuilder();
                TextPointer position = selection.Start;
                while ((position != null) && (position.CompareTo(selection.End) < 0))
                {
                    TextPointer next = position.GetPositionAtOffset(1, LogicalDirection.Forward);
                    if (next == null)
                    {
                        break;
                    }

                    TextRange bit = new TextRange(position, next);
                    if (!bit.IsEmpty)
                    {
                        bool addChar = true;
                        if (HiddenPortions != null)
                        {
                            foreach (TextRange hidden in HiddenPortions)
                            {
                                if (hidden.Contains(bit.Start) && hidden.Contains(bit.End))
                                {
                                    addChar = false;
                                    break;
                                }
                            }
                        }

                        if (addChar)
                        {
                            text.Append(bit.Text);
                        }
                    }

                    position = next;
                }
                return text.ToString();
            }
        }

        /// <summary>
        /// Strips all character formatting from the document before each repaint, so ranges that
        /// moved or shrank do not keep old colors. Errors are logged and swallowed, so a failed
        /// clear does not stop the parse that follows.
        /// </summary>
        private void ClearFormatting()
        {
            try
            {
                TextRange fullTextRange = new TextRange(RichTextBox.Document.ContentStart, RichTextBox.Document.ContentEnd);

                // This suspends the text changed event for the duration of the using block
                using (GetTextChangeSuspender())
                {
                    fullTextRange.ClearAllProperties();

                    // Set the language of all runs to prevent spell checking from 
                    // squiggly - ing matched parenthesis, FQL Code, etc.
                    for (TextPointer position = RichTextBox.Document.ContentStart;
                         position != null && position.CompareTo(RichTextBox.Document.ContentEnd) <= 0;
                         position = position.GetNextContextPosition(LogicalDirection.Forward))
                    {
                        if (position.GetPointerContext(LogicalDirection.Backward) ==
                            TextPointerContext.ElementStart &&
                            position.Parent is Run)
                        {
                            Run run = position.Parent as Run;
                            if (run.Language != EnglishLanguage)
                            {
                                run.Language = EnglishLanguage;
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        /// <summary>
        /// Walks CodeList. Invalid blocks get a red name, a red italic attribute and red bold
        /// parentheses. Valid blocks get a name in the formula color, or red when the block text is
        /// the placeholder Select Formula, and an italic attribute. Mismatch positions are marked
        /// last, as single bold red characters.
        /// </summary>
        private void ApplyFormatting()
        {
            try
            {
                FunctionColorCycler.Reset();

                // The brush is never reassigned, so the names and attributes of all valid blocks
                // share the formula color.
                SolidColorBrush brush = FormulaColorBrush;

                foreach (FqlCodeBlock fqlCodeBlock in Contents.CodeList)
                {
                    if (fqlCodeBlock.InvalidFqlCode)
                    {
                        ColorRange(fqlCodeBlock.NameRange, ErrorColorBrush);
                        if (fqlCodeBlock.HasAttribute)
                        {
                            ColorRange(fqlCodeBlock.AttributeRange, ErrorColorBrush);
                            ItalicizeRange(fqlCodeBlock.AttributeRange);
                        }
                        if (fqlCodeBlock.HasParenthesis)
                        {
                            ColorRange(fqlCodeBlock.ParenthesisOpenRange, ErrorColorBrush);
                            BoldRange(fqlCodeBlock.ParenthesisOpenRange);
                            ColorRange(fqlCodeBlock.ParenthesisCloseRange, ErrorColorBrush);
                            BoldRange(fqlCodeBlock.ParenthesisCloseRange);
                        }

                    }
                    else if (fqlCodeBlock.ValidFqlCode || fqlCodeBlock.HasParenthesis)
                    {
                        // This branch is also reached by blocks that are flagged neither valid nor
                        // invalid but have parentheses; those blocks get only their parentheses
                        // colored.
                        if(fqlCodeBlock.ValidFqlCode)
                        {
                            ColorRange(fqlCodeBlock.NameRange,
                                       fqlCodeBlock.FullText == "Select Formula" ? ErrorColorBrush : brush);

                            if (fqlCodeBlock.HasAttribute)
                            {
                                ColorRange(fqlCodeBlock.AttributeRange, brush);
                                ItalicizeRange(fqlCodeBlock.AttributeRange);
                            }
                        }

                        if (fqlCodeBlock.HasParenthesis)
                        {
		                    // Both parentheses of a block share one brush taken from the cycler,
		                    // in CodeList order, so the two ends of a pair match in color.
		                    SolidColorBrush testColor = FunctionColorCycler.NextColor();
                            ColorRange(fqlCodeBlock.ParenthesisOpenRange, testColor);
                            BoldRange(fqlCodeBlock.ParenthesisOpenRange);
		                    ColorRange(fqlCodeBlock.ParenthesisCloseRange, testColor);
                            BoldRange(fqlCodeBlock.ParenthesisCloseRange);
                        }
                    }
                }

                // Each mismatch is a single position; the character that follows it is colored and
                // bolded.
                foreach (TextPointer mismatch in Contents.Mismatches)
                {
                    ColorCharacter(mismatch, ErrorColorBrush);
                    BoldCharacter(mismatch);
                }
            }
            catch
            (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        private void UnderlineRange(TextRange textRange)
        {
            using (GetTextChangeSuspender())
            {
                textRange.ApplyPropertyValue(Inline.TextDecorationsProperty, TextDecorations.Underline);
            }
        }

        private void ItalicizeRange(TextRange textRange)
        {
            using (GetTextChangeSuspender())
            {
                textRange.ApplyPropertyValue(TextElement.FontStyleProperty, FontStyles.Italic);
            }
        }

        private void BoldRange(TextRange textRange)
        {
            using (GetTextChangeSuspender())
            {
                textRange.ApplyPropertyValue(TextElement.FontWeightProperty, FontWeights.Bold);
            }   
        }

        /// <summary>
        /// Does nothing when the pointer is null or is the last position, since there is then no
        /// following character to format.
        /// </summary>
        private void BoldCharacter(TextPointer textPointer)
        {
            if (textPointer == null)
            {
                return;
            }

            TextPointer nextPosition = textPointer.GetPositionAtOffset(1, LogicalDirection.Forward);

            if (nextPosition == null)
            {
                return;
            }

            TextRange textRange = new TextRange(textPointer, nextPosition);
            BoldRange(textRange);
        }

        /// <summary>
        /// All color, font and decoration helpers wrap their change in a text-change suspender, so
        /// they can be called from inside the text-changed handler without re-entering it.
        /// </summary>
        private void ColorRange(TextRange textRange, SolidColorBrush brush)
        {
            using (GetTextChangeSuspender())
            {
                textRange.ApplyPropertyValue(TextElement.ForegroundProperty, brush);
            }
        }

        /// <summary>
        /// The text stays in the document, and therefore in FullText and FqlText, but is drawn
        /// transparent at a font size of 0.1 so it takes almost no space.
        /// </summary>
        private void HideRange(TextRange textRange)
        {
            ColorRange(textRange, TransparentBrush);
            using (GetTextChangeSuspender())
            {
                textRange.ApplyPropertyValue(TextElement.FontSizeProperty, 0.1);
            }
        }

        /// <summary>
        /// Colors the single character after the pointer; a null pointer or one at the end of the
        /// content is ignored.
        /// </summary>
        private void ColorCharacter(TextPointer textPointer, SolidColorBrush brush)
        {
            if (textPointer == null)
            {
                return;
            }

            TextPointer nextPosition = textPointer.GetPositionAtOffset(1, LogicalDirection.Forward);

            if (nextPosition == null)
            {
                return;
            }

            TextRange textRange = new TextRange(textPointer, nextPosition);
            ColorRange(textRange, brush);
        }

        private void HighlightRange(TextRange textRange, SolidColorBrush brush)
        {
            using (GetTextChangeSuspender())
            {
                textRange.ApplyPropertyValue(TextElement.BackgroundProperty, brush);
            }
        }

        // Update the background highlight of the selected range
        private void UpdateEditRangeHighlight()
        {
            try
            {
                if (!IsVisible)
                {
                    return;
                }

                // The whole document background is cleared first in both branches, so an earlier
                // highlight does not survive a selection change.
                TextRange fullTextRange = new TextRange(RichTextBox.Document.ContentStart, RichTextBox.Document.ContentEnd);

                // This suspends the text changed event for the duration of the using block
                if (UseBackgroundHighlight)
                {
                    // Painted-highlight mode stands in for the native selection while the box
                    // lacks focus: the stored Selection.Range is painted light blue.
                    using (GetTextChangeSuspender())
                    {
                        fullTextRange.ApplyPropertyValue(TextElement.BackgroundProperty, TransparentBrush);
                        if (Selection.Range != null && !Selection.Range.IsEmpty)
                        {
                            Selection.Range.ApplyPropertyValue(TextElement.BackgroundProperty,
                                                               SelectionHighlightBrush);
                        }
                    }
                }
                else
                {
                    // With focus, the background is only cleared, and the RichTextBox shows its
                    // own selection instead.
                    using (GetTextChangeSuspender())
                    {
                        fullTextRange.ApplyPropertyValue(TextElement.BackgroundProperty, TransparentBrush);
                    }
                }
                // Runs last because it reads UseBackgroundHighlight and Selection.Range, which the
                // steps above depend on.
                UpdateFakeCaret();
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        /// <summary>
        /// Acts only on a real change of value. Turning suspension off clears the queued flag, so
        /// PreviewQueuedChanged reports false and OutputChanged is raised, delivering any edits
        /// made while focused. Turning it on leaves the queued flag as it is and also raises
        /// OutputChanged unless a preview is queued.
        /// </summary>
        private bool IsOutputChangeSuspended
        {
            get { return _isOutputChangeSuspended; }
            set
            {
                if (_isOutputChangeSuspended == value)
                {
                    return;
                }
                
                _isOutputChangeSuspended = value;
                
                // Reset queued state when no longer suspended
                if (!_isOutputChangeSuspended)
                {
                    _isPreviewQueued = false;
                }

                if (PreviewQueuedChanged != null)
                {
                    PreviewQueuedChanged(this, new IsPreviewQueuedEventArgs(_isPreviewQueued));
                }

                if (_isPreviewQueued == false && OutputChanged != null)
                {
                    OutputChanged(this, EventArgs.Empty);
                }
            }
        }

        /// <summary>
        /// The focus handlers set it to false on gaining focus and true on losing it; it chooses
        /// between the painted highlight with fake caret and the native selection.
        /// </summary>
        public bool UseBackgroundHighlight { get; set; }

        /// <summary>
        /// Decides whether an output change is delivered now or queued. Example: while the box has
        /// focus, a text change calls this with false, so _isPreviewQueued becomes true and only
        /// PreviewQueuedChanged(true) fires. Pressing Enter calls it with true, which clears the
        /// flag and raises OutputChanged. Losing focus delivers the change through
        /// IsOutputChangeSuspended.
        /// </summary>
        private void TriggerOutputChanged(bool forceUpdate)
        {
            _isPreviewQueued = forceUpdate ? false : IsOutputChangeSuspended;

            if (PreviewQueuedChanged != null)
            {
                PreviewQueuedChanged(this, new IsPreviewQueuedEventArgs(_isPreviewQueued));
            }

            if (_isPreviewQueued)
            {
                return;
            }

            if (OutputChanged != null)
            {
                OutputChanged(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// When Contents.SkipOuterWrapperFunction returns true for the given codes, the contents
        /// range of the first block in CodeList is selected; otherwise the whole FQL portion is
        /// selected.
        /// </summary>
        public void SelectDefaultCode(List<String> skipOnEditCodes)
        {
            if (Contents.SkipOuterWrapperFunction(skipOnEditCodes))
            {
                SelectText(Contents.CodeList[0].ContentsRange);
            }
            else
            {
                SelectFqlPortion();
            }
        }

        #endregion

        #region Events

        /// <summary>
        /// Skipped entirely while the pane manager suspends activation handling. Otherwise it
        /// switches to native-selection mode, suspends output so that edits are queued, and clears
        /// the painted highlight.
        /// </summary>
        private void RichTextBox_GotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            try
            {
                if (Globals.PaneManager != null && Globals.PaneManager.IsActivateDeactivateSuspended == true)
                    return;

                UseBackgroundHighlight = false;
                IsOutputChangeSuspended = true;
                UpdateEditRangeHighlight();

                // Now, re-set the Selection, such that the Selection will show

                using (GetSelectionChangeSuspender())
                {
                    // Apparently the selection is erased when the control loses focus.
                    // Deselected text kind of stinks, so, this will fix it.
                    if (Selection.HasText)
                    {
                        // Reapplies the stored selection while the selection handler is detached,
                        // so reselecting does not recompute Selection.
                        RichTextBox.Selection.Select(Selection.Range.Start, Selection.Range.End);
                    }
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Returns early after Dispose or while the pane manager suspends activation handling.
        /// Otherwise it returns to painted-highlight mode, adjusts the selection, repaints, and
        /// ends output suspension, which raises OutputChanged.
        /// </summary>
        private void RichTextBox_LostKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            try
            {
                if (_disposed == true)
                    return;

                if (Globals.PaneManager != null && Globals.PaneManager.IsActivateDeactivateSuspended == true)
                    return;

                UseBackgroundHighlight = true;

                // Clear the selection if no code is in the box
                // Select the code if the entire box contains one code
                if (Contents != null)
                {
                    // With no codes and an empty FQL portion, the selection collapses onto that
                    // portion, so the fake caret marks the point where text would be entered.
                    if (Contents.CodeTree.Count == 0 && FqlPortion != null && FqlPortion.IsEmpty)
                    {
                        RichTextBox.Selection.Select(FqlPortion.Start, FqlPortion.End);
                    }
                    else if (Contents.CodeTree.Count == 1 &&
                      Contents.CodeTree[0].FullText == FqlText && Contents.TotalFqlCodes == 1)
                    {
                        // When one code spans the entire FQL text, that code is selected as a
                        // whole.
                        SelectFqlCode(Contents.CodeTree[0]);
                    }
                    else if (RichTextBox.Selection.IsEmpty)
                    {
                        // With only a caret, a placeholder Select Formula block under the caret is
                        // selected as a whole.
                        FqlCodeBlock current = Contents.FindLowestLevelFunction(RichTextBox.Selection.Start);
                        if (current != null && current.FullText == "Select Formula")
                        {
                            SelectFqlCode(current);
                        }
                    }
                }
                
                UpdateEditRangeHighlight();

                // Done last, so the OutputChanged raised by this setter comes after the final
                // selection and repaint.
                IsOutputChangeSuspended = false;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void RichTextBox_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            try
            {
                // The caret rectangle moves when the box is resized, so the fake caret is placed
                // again.
                UpdateFakeCaret();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Steps forward while each one-offset step covers empty text, as it does at element
        /// boundaries such as run or paragraph tags. It stops before the first real character or at
        /// the end of the content, so two positions that differ only by tags compare as equal.
        /// </summary>
        private static TextPointer MoveForwardOverBlanks(TextPointer textPointer)
        {
            TextPointer returnPointer = textPointer;
            while (true)
            {
                TextPointer next = returnPointer.GetPositionAtOffset(1, LogicalDirection.Forward);
                if (next == null)
                {
                    break;
                }

                TextRange text = new TextRange(returnPointer, next);
                if (!String.IsNullOrEmpty(text.Text))
                {
                    break;
                }

                returnPointer = next;
            }

            return returnPointer;
        }

        /// <summary>
        /// Mirror of MoveForwardOverBlanks: it steps back one offset at a time while the step
        /// covers no text.
        /// </summary>
        private static TextPointer MoveBackwardOverBlanks(TextPointer textPointer)
        {
            TextPointer returnPointer = textPointer;
            while (true)
            {
                TextPointer previous = returnPointer.GetPositionAtOffset(-1, LogicalDirection.Forward);
                if (previous == null)
                {
                    break;
                }

                TextRange text = new TextRange(previous, returnPointer);
                if (!String.IsNullOrEmpty(text.Text))
                {
                    break;
                }

                returnPointer = previous;
            }

            return returnPointer;
        }

        /// <summary>
        /// With Shift held and no current selection, selects from the caret, clamped into the FQL
        /// portion, to newPosition; otherwise it only moves the caret. The key is marked handled in
        /// both cases, and FqlPortion must not be null.
        /// </summary>
        private void UpdateKeySelection(KeyEventArgs e, TextPointer newPosition)
        {
            if ((e.KeyboardDevice.Modifiers & ModifierKeys.Shift) == ModifierKeys.Shift &&
                RichTextBox.Selection.IsEmpty)
            {
                TextPointer anchor = RichTextBox.CaretPosition;
                if (anchor.CompareTo(FqlPortion.End) > 0)
                {
                    anchor = FqlPortion.End;
                }
                if (anchor.CompareTo(FqlPortion.Start) < 0)
                {
                    anchor = FqlPortion.Start;
                }

                SetSelection(new TextRange(anchor, newPosition));
            }
            else
            {
                SetSelection(newPosition);
            }

            e.Handled = true;
        }

        /// <summary>
        /// Moves over exactly one visible character plus any element boundaries after it. Example:
        /// with the caret before "ab", the first step covers "a" and sets rangeFinished; the next
        /// non-empty step would cover "b", so the loop stops between the two. It returns the last
        /// reached position when the content ends.
        /// </summary>
        private TextPointer NavigateOverCharacter(TextPointer textPointer, LogicalDirection direction)
        {
            int offset = direction == LogicalDirection.Backward ? -1 : 1;

            bool rangeFinished = false;

            while (true)
            {
                TextPointer nextPosition = textPointer.GetPositionAtOffset(offset, LogicalDirection.Forward);

                // End of the box
                if (nextPosition == null)
                {
                    break;
                }

                TextRange range = textPointer.CompareTo(nextPosition) < 0 ? new TextRange(textPointer, nextPosition) : new TextRange(nextPosition, textPointer);
                if (range.Text != "")
                {
                    if (rangeFinished)
                    {
                        break;
                    }
                    rangeFinished = true;
                }

                textPointer = nextPosition;
            }

            return textPointer;
        }

        /// <summary>
        /// Keeps stepping in the given direction while the pointer is inside any hidden range, a
        /// range's own end excepted, so the caret never rests inside hidden text. It stops early at
        /// the end of the content.
        /// </summary>
        private TextPointer NavigateOverHidden(TextPointer textPointer, LogicalDirection direction)
        {
            if (HiddenPortions == null)
            {
                return textPointer;
            }

            int offset = direction == LogicalDirection.Backward ? -1 : 1;

            while (true)
            {
                bool isHidden = false;

                foreach (TextRange hiddenRange in HiddenPortions)
                {
                    if (hiddenRange.Contains(textPointer) && (textPointer.CompareTo(hiddenRange.End) != 0))
                    {
                        isHidden = true;
                        break;
                    }
                }

                if (!isHidden)
                {
                    break;
                }

                TextPointer nextPosition = textPointer.GetPositionAtOffset(offset, LogicalDirection.Forward);
                if (nextPosition == null)
                {
                    break;
                }

                textPointer = nextPosition;
            }

            return textPointer;
        }

        private void CommandBinding_Copy_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            try
            {
                // get the selection without the hidden portions and bail if there is none
                string text = SelectedVisibleText;
                if (text == null)
                {
                    return;
                }

                // try 10 times and ignore intermittent errors
                for (int i = 0; i < 10; i++)
                {
                    try
                    {
                        // Each failed attempt is swallowed and followed by a 10 ms sleep, so at
                        // most ten attempts are made, blocking the UI thread for up to about 100
                        // ms.
                        Clipboard.SetText(text, TextDataFormat.Text);

                        // we're done here
                        return;
                    }
                    catch
                    {
                    }

                    // dirty, but should be really infrequent
                    System.Threading.Thread.Sleep(10);
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void CommandBinding_Undo_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            try
            {
                RestoreUndoState();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void CommandBinding_Redo_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            try
            {
                RestoreRedoState();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private bool _isLocked;

        private bool _disposed;

        /// <summary>
        /// Also makes the RichTextBox read-only; the preview handlers swallow the keys and text
        /// they guard while the box is locked.
        /// </summary>
        public bool IsLocked
        {
            private get
            {
                return _isLocked;
            }
            set
            {
                _isLocked = value;
                RichTextBox.IsReadOnly = value;
            }
        }

        public void SetFocus()
        {
            RichTextBox.Focus();
        }

        /// <summary>
        /// Handles Enter, caret movement over hidden text, and keys that could delete text outside
        /// the FQL portion. Deleting a whole selected function name unwraps the function instead.
        /// </summary>
        private void RichTextBox_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                if (e.Key == Key.Return)
                {
                    // Enter forces output delivery even while focused; the key is not marked
                    // handled, so the RichTextBox still processes it.
                    TriggerOutputChanged(true);
                    return;
                }

                if (HiddenPortions != null && HiddenPortions.Count > 0)
                {
                    if (e.Key == Key.Left || e.Key == Key.Right)
                    {
                        LogicalDirection direction = e.Key == Key.Left ? LogicalDirection.Backward : LogicalDirection.Forward;
                        TextPointer position = RichTextBox.CaretPosition;
                        bool doShiftSelect = (e.KeyboardDevice.Modifiers & ModifierKeys.Shift) == ModifierKeys.Shift;
                        // The anchor is the selection end opposite the caret, so Shift extends the
                        // selection from the fixed end.
                        TextPointer anchor = position.CompareTo(RichTextBox.Selection.Start) == 0
                            ? RichTextBox.Selection.End
                            : RichTextBox.Selection.Start;
                        // First crosses one visible character, then leaves any hidden range in the
                        // same direction.
                        position = NavigateOverCharacter(position, direction);
                        position = NavigateOverHidden(position, direction);
                        if (doShiftSelect)
                        {
                            RichTextBox.Selection.Select(anchor, position);
                        }
                        else
                        {
                            RichTextBox.CaretPosition = position;
                        }

                        // Don't allow the default behavior
                        e.Handled = true;
                        return;
                    }
                }

                // Only these keys can remove or replace selected text; every other key keeps its
                // default handling, and typed characters are checked in PreviewTextInput.
                if (e.Key != Key.X && e.Key != Key.V && e.Key != Key.Delete && e.Key != Key.Back && e.Key != Key.Space)
                {
                    return;
                }

                if (FqlPortion == null)
                {
                    return;
                }

                // If this control is set to locked, just return
                if (IsLocked)
                {
                    e.Handled = true;
                    return;
                }

                // Both the FQL bounds and the selection are widened over element boundaries, so a
                // position that differs only by tags is not treated as outside.
                TextPointer fqlStart = MoveBackwardOverBlanks(FqlPortion.Start);
                TextPointer fqlEnd = MoveForwardOverBlanks(FqlPortion.End);

                TextPointer selectionStart = MoveBackwardOverBlanks(RichTextBox.Selection.Start);
                TextPointer selectionEnd = MoveForwardOverBlanks(RichTextBox.Selection.End);

                bool selectionEndOverlaps = selectionEnd.CompareTo(fqlEnd) > 0;
                bool selectionStartOverlaps = selectionStart.CompareTo(fqlStart) < 0;

                bool selectionEndOverlapsExact = selectionEnd.CompareTo(fqlEnd) == 0;
                bool selectionStartOverlapsExact = selectionStart.CompareTo(fqlStart) == 0;

                // If the selection lies before or beyond the fql code
                if ((selectionEndOverlaps || selectionStartOverlaps))
                {
                    // When the selection reaches outside the FQL portion, Ctrl+X and Ctrl+V are
                    // blocked, and so are Delete, Backspace and Space regardless of modifiers.
                    if ((
                            (e.KeyboardDevice.Modifiers & ModifierKeys.Control) == ModifierKeys.Control
                            &&
                            (e.Key == Key.X || e.Key == Key.V)
                        ) ||
                        (e.Key == Key.Delete || e.Key == Key.Back || e.Key == Key.Space))
                    {
                        // If ctrl-key is pressed, block the action
                        e.Handled = true;
                        return;
                    }
                }

                if (RichTextBox.Selection.IsEmpty)
                {
                    // A caret exactly at the FQL end with Delete, or exactly at its start with
                    // Backspace, would remove grey suffix or prefix text, so the key is swallowed.
                    if ((selectionEndOverlapsExact && e.Key == Key.Delete) || (selectionStartOverlapsExact && e.Key == Key.Back))
                    {
                        // If the selection lies exactly before or exactly beyond the fql code, block the action
                        e.Handled = true;
                        return;
                    }
                }

                // When the user hits the delete or back key, remove the wrapper function
                if (e.Key == Key.Delete || e.Key == Key.Back)
                {
                    // Bail if the selection is not the function name
                    if (Selection.IsSingleCodeNameSelected)
                    {
                        // The selection is recomputed first, so GetSingleCode reflects the current
                        // caret and selection.
                        UpdateEditRange();

                        // something went wrong?  bail
                        if (!Selection.IsSingleCode)
                        {
                            TPLogger.Error("Trying to delete a wrapper function when multiple codes are selected");
                            return;
                        }

                        // The block is replaced with its first non-empty argument, or with an
                        // empty string when it has none. Example: if ConvertToArgumentArray yields
                        // an empty string and then B, the block becomes B.
                        FqlCodeBlock fqlCodeBlock = Selection.GetSingleCode();

                        string replacementText = "";
                        if (fqlCodeBlock != null)
                        {
                            foreach (string arg in fqlCodeBlock.ConvertToArgumentArray())
                            {
                                if (!string.IsNullOrEmpty(arg))
                                {
                                    replacementText = arg;
                                    break;
                                }
                            }
                        }

                        ReplaceSelectedFormulas(0, replacementText);

                        e.Handled = true;
                    }
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private bool _textInputLogged;

        /// <summary>
        /// Logs the first edit once, then swallows typed text whenever the selection reaches
        /// outside the FQL portion, or whenever the box is locked.
        /// </summary>
        private void RichTextBox_PreviewTextInput(object sender, TextCompositionEventArgs e)
        {
            try
            {
                if (!_textInputLogged)
                {
                    // Logged once until ResetLogging clears _textInputLogged.
                    TPLogger.LogSidebarEvent("FormulaWorkspaceTextEdited");
                    _textInputLogged = true;
                }
                if (FqlPortion == null)
                {
                    return;
                }

                // If this control is set to locked, just return
                if (IsLocked)
                {
                    e.Handled = true;
                    return;
                }

                TextPointer fqlStart = MoveBackwardOverBlanks(FqlPortion.Start);
                TextPointer fqlEnd = MoveForwardOverBlanks(FqlPortion.End);

                TextPointer selectionStart = MoveBackwardOverBlanks(RichTextBox.Selection.Start);
                TextPointer selectionEnd = MoveForwardOverBlanks(RichTextBox.Selection.End);

                bool selectionEndOverlaps = selectionEnd.CompareTo(fqlEnd) > 0;
                bool selectionStartOverlaps = selectionStart.CompareTo(fqlStart) < 0;

                // The same widened comparison as in PreviewKeyDown; any overlap with the prefix or
                // suffix blocks the input.
                if (selectionEndOverlaps || selectionStartOverlaps)
                {
                    e.Handled = true;
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Recomputes Selection from the native selection: it finds the blocks in range, lets the
        /// validator limit them, clamps the range to the FQL portion, reports the change and
        /// repaints the highlight.
        /// </summary>
        private void UpdateEditRange()
        {
            try
            {
                List<FqlCodeBlock> fqlCodeBlocks = GetFqlCodeBlocks(RichTextBox.Selection);
                FqlCodeBlockValidator.LimitCodesForMultiSelection(fqlCodeBlocks, IsScreening);

                Selection.UpdateSelection(RichTextBox.Selection, fqlCodeBlocks);

                if (FqlPortion != null)
                {
                    // Clamped after UpdateSelection, so a selection dragged into the prefix or
                    // suffix is reduced to its FQL part.
                    Selection.Range = LimitTextRangeToFqlPortion(Selection.Range);
                }

                HandleSelectionChange();

                UpdateEditRangeHighlight();
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        private void HandleSelectionChange()
        {
            // Compares only the text, so moving to a different range with identical text does not
            // raise SelectionChanged.
            if (_selectedCodeText != Selection.Range.Text)
            {
                _selectedCodeText = Selection.Range.Text;
                if(SelectionChanged != null)
                {
                    SelectionChanged(this, new FqlCodeSelectEventArgs(Selection));
                }
            }
        }

        /// <summary>
        /// Clamps both ends into the FQL portion. Example: with the FQL portion spanning offsets 5
        /// to 20, a range from 2 to 8 becomes 5 to 8, and a range from 22 to 25 collapses to 20. It
        /// returns null when either input is null.
        /// </summary>
        private TextRange LimitTextRangeToFqlPortion(TextRange textRange)
        {
            if ((textRange != null) && (FqlPortion != null))
            {
                TextPointer selectionStart = textRange.Start;
                TextPointer selectionEnd = textRange.End;

                if (selectionStart.CompareTo(FqlPortion.Start) < 0)
                {
                    selectionStart = FqlPortion.Start;
                }
                if (selectionEnd.CompareTo(FqlPortion.Start) < 0)
                {
                    selectionEnd = FqlPortion.Start;
                }

                if (selectionStart.CompareTo(FqlPortion.End) > 0)
                {
                    selectionStart = FqlPortion.End;
                }
                if (selectionEnd.CompareTo(FqlPortion.End) > 0)
                {
                    selectionEnd = FqlPortion.End;
                }

                return new TextRange(selectionStart, selectionEnd);
            }
            return null;
        }

        /// <summary>
        /// Returns null for an empty range, a missing Contents or a failed parse; callers treat
        /// null as no blocks.
        /// </summary>
        private List<FqlCodeBlock> GetFqlCodeBlocks(TextRange textRange)
        {
            if (textRange.IsEmpty || Contents == null || !IsValid)
            {
                return null;
            }

            return Contents.FindFunctionsInRange(textRange);
        }


        #endregion

        #region Undo / Redo

        private void SaveUndoState()
        {
            // Goes through the buffered firer, so SaveUndoStateNow runs later unless the timer is
            // stopped first.
            BufferedSaveUndoEventFirer.FireEvent(null, EventArgs.Empty);
        }

        /// <summary>
        /// Saves nothing when the box is empty or the FQL text matches the top state; otherwise it
        /// pushes the current state and clears the redo stack.
        /// </summary>
        private void SaveUndoStateNow()
        {
            if (String.IsNullOrEmpty(FullText))
            {
                return;
            }

            // Reaching the placeholder FQL text clears both stacks instead of saving it, so the
            // history starts over from the next saved state.
            if (FqlText == "Select Formula")
            {
                ResetUndoStack();
                return;
            }

            // Duplicates are detected by FQL text only, so a change confined to the prefix or
            // suffix is not saved as a new state.
            if (UndoStack.Count > 0 && UndoStack.Peek().FqlText == FqlText)
            {
                // Do not alter the stack if NOTHING has changed
                return;
            }

            UndoState undoState = new UndoState();
            undoState.GetState(this);

            UndoStack.Push(undoState);

            // Redo Stack is always cleared when a new undo state is saved
            RedoStack.Clear();
        }

        /// <summary>
        /// Undo keeps the state being shown on top of UndoStack and moves it to RedoStack.
        /// </summary>
        private void RestoreUndoState()
        {
            BufferedSaveUndoEventFirer.StopTimer();

            if (UndoStack.Count <= 1)
            {
                return;
            }

            // Example: with UndoStack holding A then B and B shown, B moves to RedoStack and A is
            // applied; with only A, the method returns before this line.
            RedoStack.Push(UndoStack.Pop());

            UndoState undoState = UndoStack.Peek();
            using (GetSelectionChangeSuspender())
            {
                undoState.SetState(this);
                // Flushing inside the suspender makes the reparse happen now. The restored state
                // is still on top of UndoStack, so the text-changed handler finds matching text
                // and pushes nothing.
                BufferedTextChangedEventFirer.FlushEvent();
            }

            SetSelection(FqlPortion);
        }

        private void RestoreRedoState()
        {
            BufferedSaveUndoEventFirer.StopTimer();

            if (RedoStack.Count <= 0)
            {
                return;
            }

            // The redone state becomes the top of UndoStack again, so the next undo returns from
            // it.
            UndoStack.Push(RedoStack.Pop());

            UndoState undoState = UndoStack.Peek();

            using (GetSelectionChangeSuspender())
            {
                undoState.SetState(this);
                BufferedTextChangedEventFirer.FlushEvent();
            }

            SetSelection(FqlPortion);
        }

        /// <summary>
        /// A snapshot of the box's text; only Text is restored by SetState, while FqlText is used
        /// for duplicate checks.
        /// </summary>
        private class UndoState
        {
            public string Text { get; set; }
            public string FqlText { get; set; }

            public void GetState(FormulaRichTextBox box)
            {
                Text = (box.FullText ?? "");
                FqlText = (box.FqlText ?? "");
            }

            public void SetState(FormulaRichTextBox box)
            {
                // An empty snapshot clears the selected text instead of calling SetText.
                if (Text == "")
                {
                    box.ClearSelectedText();
                    return;
                }

                box.SetText(Text);
            }
        }

        public void Undo()
        {
            RestoreUndoState();
        }

        public void Redo()
        {
            RestoreRedoState();
        }

        public void ResetUndoStack()
        {
            // Stops a pending buffered save first, so that it cannot refill the stacks after they
            // are cleared.
            BufferedSaveUndoEventFirer.StopTimer();

            UndoStack.Clear();
            RedoStack.Clear();
        }

        #endregion

        #region Single Selection Handling

        private void SetSelection(TextPointer textPointer)
        {
            if (textPointer == null)
            {
                return;
            }

            // Collapses the selection at the pointer, then flushes the buffered selection handler
            // so Selection is updated before the call returns.
            RichTextBox.Selection.Select(textPointer, textPointer);
            BufferedSelectionChangedEventFirer.FlushEvent();
        }

        private void SetSelection(TextRange textRange)
        {
            if (textRange == null)
            {
                return;
            }

            RichTextBox.Selection.Select(textRange.Start, textRange.End);
            BufferedSelectionChangedEventFirer.FlushEvent();
        }

        public void SelectFqlCode(FqlCodeBlock fqlCodeBlock)
        {
            // The range runs to one position past End, so the character at End is included.
            SetSelection(new TextRange(fqlCodeBlock.Start, fqlCodeBlock.End.GetPositionAtOffset(1, LogicalDirection.Forward)));
        }

        public void SelectFqlCodeText(FqlCodeBlock fqlCodeBlock, string text)
        {
            // When FindText returns null, SetSelection ignores it and the selection stays as it
            // was.
            SetSelection(fqlCodeBlock.FindText(text));
        }

        public void SelectFqlPortion()
        {
            SetSelection(FqlPortion);
        }

        public void SelectText(TextRange text)
        {
            SetSelection(text);
        }

        #endregion

        /// <summary>
        /// Replaces the full text of the selected code at index. It does nothing without codes,
        /// with an index at or beyond CodeCount, or when the text is unchanged.
        /// </summary>
        public void ReplaceSelectedFormulas(int index, string text)
        {
            if (Selection.HasCodes)
            {
                if (index >= Selection.CodeCount)
                {
                    TPLogger.Error("Error replacing selected formula - the index is invalid");
                    return;
                }

                if (Selection.GetCode(index).FullText == text)
                {
                    return;
                }

                using (GetSelectionChangeSuspender())
                {
                    // Formatting is cleared before writing, so the new text does not take on the
                    // colors of the block it replaces.
                    ClearFormatting();
                    Selection.GetCode(index).FullRange.Text = text;
                    BufferedTextChangedEventFirer.FlushEvent();
                }
                
                SetSelection(RichTextBox.Selection);
            }
        }

        /// <summary>
        /// Does nothing when the text already matches. When FqlPortion is known, the selection is
        /// clamped to it before writing, so prefix and suffix text is not overwritten.
        /// </summary>
        public void ReplaceSelectedText(string newText)
        {
            if ((RichTextBox.Selection != null) && (RichTextBox.Selection.Text != newText))
            {
                using (GetSelectionChangeSuspender())
                {
                    LimitSelection();

                    RichTextBox.Selection.Text = newText;
                    BufferedTextChangedEventFirer.FlushEvent();
                }

                SetSelection(RichTextBox.Selection);
            }
        }

        /// <summary>
        /// Clears only when there is selected text, and clamps the selection to the FQL portion
        /// first.
        /// </summary>
        public void ClearSelectedText()
        {
            if ((RichTextBox.Selection != null) && (String.IsNullOrEmpty(RichTextBox.Selection.Text) == false))
            {
                using (GetSelectionChangeSuspender())
                {
                    LimitSelection();

                    RichTextBox.Selection.Text = "";
                    BufferedTextChangedEventFirer.FlushEvent();
                }

                SetSelection(RichTextBox.Selection);
            }
        }

        /// <summary>
        /// Writes only when Selection is a single position; the text handler is flushed after the
        /// selection suspender ends, then the new range is selected.
        /// </summary>
        public void InsertFormula(string newText)
        {
            if (Selection.HasSinglePosition)
            {
                using (GetSelectionChangeSuspender())
                {
                    Selection.Range.Text = newText;
                }
                BufferedTextChangedEventFirer.FlushEvent();
                SetSelection(Selection.Range);
            }
        }

        /// <summary>
        /// Replaces the entire document, prefix and suffix included, then flushes both buffered
        /// handlers and recomputes Selection.
        /// </summary>
        public void SetText(string newText)
        {
            ClearFormatting();

            RichTextBox.Selection.Select(RichTextBox.Document.ContentStart, RichTextBox.Document.ContentEnd);
            RichTextBox.Selection.Text = newText;
            BufferedTextChangedEventFirer.FlushEvent();
            BufferedSelectionChangedEventFirer.FlushEvent();

            UpdateEditRange();
        }

        /// <summary>
        /// Rewrites the grey prefix and suffix with text-changed handling detached, then repaints
        /// and saves undo itself. It does nothing while either section is unknown.
        /// </summary>
        public void SetPrefixSuffix(string prefix, string suffix)
        {
            if ((EqFdsPrefix == null) || (EqFdsSuffix == null))
            {
                return;
            }

            bool changed = false;

            if (EqFdsPrefix.Text != prefix)
            {
                using (GetTextChangeSuspender())
                {
                    EqFdsPrefix.Text = prefix;
                }
                changed = true;
            }

            if (EqFdsSuffix.Text != suffix)
            {
                // After the prefix is rewritten, the suffix range can begin before the prefix end.
                // A positive offset, for example 3, moves the suffix start forward by 3 so that
                // writing the suffix does not overwrite the new prefix.
                int offset = EqFdsSuffix.Start.GetOffsetToPosition(EqFdsPrefix.End);
                if (offset > 0)
                {
                    EqFdsSuffix = new TextRange(EqFdsSuffix.Start.GetPositionAtOffset(offset, LogicalDirection.Forward), EqFdsSuffix.End);
                }

                using (GetTextChangeSuspender())
                {
                    EqFdsSuffix.Text = suffix;
                }
                changed = true;
            }

            if (!changed)
            {
                return;
            }

            // TextChanged handling was detached during these edits, so the repaint and undo save
            // normally done in RichTextBox_TextChanged are done here instead.
            ClearFormatting();

            TextRange fullTextRange = new TextRange(RichTextBox.Document.ContentStart, RichTextBox.Document.ContentEnd);
            bool saveUndoState = false;
            // The comparison trims both texts, so a change only in surrounding whitespace does not
            // add an undo state.
            if (UndoStack.Count == 0 || fullTextRange.Text.Trim() != UndoStack.Peek().Text.Trim())
            {
                saveUndoState = true;
            }

            UpdateFunctionHighlighting();

            if (saveUndoState)
            {
                SaveUndoState();
            }

            // The whole text is clamped to the FQL portion, which leaves the entire FQL portion
            // selected.
            Selection.Range = LimitTextRangeToFqlPortion(fullTextRange);

            if (Selection.Range != null)
            {
                SetSelection(Selection.Range);
            }
        }

        /// <summary>
        /// Text of the range GetTextRange chose at the last parse; empty when that range is null.
        /// </summary>
        public string FullText
        {
            get
            {
                if (TextRange != null)
                {
                    return TextRange.Text;
                }
                return "";
            }
        }

        /// <summary>
        /// Includes any hidden text inside the FQL portion; empty after a failed parse.
        /// </summary>
        public string FqlText
        {
            get
            {
                if (FqlPortion != null)
                {
                    return FqlPortion.Text;
                }
                return "";
            }
        }

        /// <summary>
        /// Writing FqlPortion.Text raises TextChanged in the usual way; the flush makes the reparse
        /// happen before UpdateEditRange reads it.
        /// </summary>
        public void SetFqlCode(string newText)
        {
            if ((FqlPortion != null) && (FqlPortion.Text != newText))
            {
                FqlPortion.Text = newText;
                BufferedTextChangedEventFirer.FlushEvent();
                UpdateEditRange();
            }
        }

        /// <summary>
        /// Replacements are applied in dictionary enumeration order; an exception is logged and the
        /// method returns false.
        /// </summary>
        public bool ReplaceText(Dictionary<string, string> replacementDictionary)
        {
            try
            {
                List<Tuple<string, string>> replacementList = new List<Tuple<string, string>>();
                foreach (KeyValuePair<string, string> kvp in replacementDictionary)
                {
                    replacementList.Add(Tuple.Create(kvp.Key, kvp.Value));
                }

                return ReplaceText(replacementList);
            }
            catch(Exception e)
            {
                TPLogger.Error(e);
            }

            return false;
        }

        /// <summary>
        /// Applies each pair in list order to the FQL text and the selection text, and returns true
        /// only when the trimmed FQL text changed. Nothing is changed when the FQL portion is
        /// missing or empty.
        /// </summary>
        public bool ReplaceText(List<Tuple<string, string>> replacementList)
        {
            try
            {
                if ((FqlPortion == null) || (FqlPortion.IsEmpty) || (Selection == null))
                {
                    return false;
                }

                string fqlNewText = FqlPortion.Text;
                string selectionNewText = Selection.Text;

                foreach (Tuple<string, string> replacementEntry in replacementList)
	            {
		            // Pairs chain: with ("A", "B") followed by ("B", "C"), the text "A" becomes
		            // "B" and then "C".
		            fqlNewText = fqlNewText.Replace(replacementEntry.Item1, replacementEntry.Item2);
                    selectionNewText = selectionNewText.Replace(replacementEntry.Item1, replacementEntry.Item2);
	            }

                if (FqlPortion.Text.Trim() != fqlNewText.Trim())
                {
                    // The stack is gonna be hosed if the function names are changing
                    // Re-build the stacks.
                    List<UndoState> undoStateList = new List<UndoState>();
                    // Every undo and redo state is rewritten with the same pairs, so a later undo
                    // does not bring back the old text.
                    undoStateList.AddRange(UndoStack);
                    undoStateList.AddRange(RedoStack);

                    foreach (UndoState undoState in undoStateList)
                    {
                        foreach (Tuple<string, string> replacementEntry in replacementList)
                        {
                            undoState.Text = undoState.Text.Replace(replacementEntry.Item1, replacementEntry.Item2);
                            undoState.FqlText = undoState.FqlText.Replace(replacementEntry.Item1, replacementEntry.Item2);
                        }
                    }

                    FqlPortion.Text = fqlNewText;
                    BufferedTextChangedEventFirer.FlushEvent();

                    bool found = false;
                    // After the flush, Contents holds the reparsed blocks; the block matching the
                    // rewritten selection text is selected, or Selection is recomputed when none
                    // matches.
                    foreach (FqlCodeBlock fqlCodeBlock in Contents.CodeList)
                    {
                        if (fqlCodeBlock.FullText == selectionNewText)
                        {
                            SelectFqlCode(fqlCodeBlock);
                            found = true;
                            break;
                        }
                    }

                    if (found == false)
                    {
                        UpdateEditRange();
                    }

                    return true;
                }
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }

            return false;
        }

        /// <summary>
        /// With a single selected code, the caret moves just past that code; otherwise the
        /// selection is clamped and collapsed to its end. The operator is then inserted there, the
        /// caret moves after it and the box takes focus.
        /// </summary>
        public void AppendOperator(string op)
        {
            using (GetSelectionChangeSuspender())
            {
                if (!RichTextBox.Selection.IsEmpty && Selection.IsSingleCode)
                {
                    TextPointer newPosition = Selection.GetSingleCode().End.GetPositionAtOffset(1, LogicalDirection.Forward);
                    if (newPosition == null)
                    {
                        return;
                    }

                    SetSelection(newPosition);
                }
                else
                {
                    LimitSelection();
                    SetSelection(RichTextBox.Selection.End);
                }

                RichTextBox.Selection.Text = op;
            }
            SetSelection(RichTextBox.Selection.End);
            BufferedTextChangedEventFirer.FlushEvent();
            RichTextBox.Focus();
        }

        /// <summary>
        /// When one code spans the whole FQL text it is selected whole; otherwise the selection is
        /// clamped to the FQL portion.
        /// </summary>
        public void PrepareForWrap()
        {
            if (Contents.TotalFqlCodes == 1 && Contents.CodeTree[0].FullText == FqlText)
            {
                SelectFqlCode(Contents.CodeTree[0]);
            }
            else
            {
                LimitSelection();
            }
        }

        /// <summary>
        /// Clamps the native selection into the FQL portion and reselects when the selection was
        /// empty or its text changed. With no FqlPortion the selection is used as it is, and only
        /// an empty selection is set again.
        /// </summary>
        public void LimitSelection()
        {
            TextRange limitedSelection = RichTextBox.Selection;
            if ((limitedSelection != null) && (FqlPortion != null))
            {
                TextPointer selectionStart = limitedSelection.Start;
                TextPointer selectionEnd = limitedSelection.End;

                if (selectionStart.CompareTo(FqlPortion.Start) < 0)
                {
                    selectionStart = FqlPortion.Start;
                }
                if (selectionEnd.CompareTo(FqlPortion.Start) < 0)
                {
                    selectionEnd = FqlPortion.Start;
                }

                if (selectionStart.CompareTo(FqlPortion.End) > 0)
                {
                    selectionStart = FqlPortion.End;
                }
                if (selectionEnd.CompareTo(FqlPortion.End) > 0)
                {
                    selectionEnd = FqlPortion.End;
                }

                limitedSelection = new TextRange(selectionStart, selectionEnd);
            }

            if (RichTextBox.Selection.IsEmpty || limitedSelection.Text != RichTextBox.Selection.Text)
            {
                SetSelection(limitedSelection);
            }
        }

        #region Parsing

        /// <summary>
        /// Subscribed to the RichTextBox; only forwards the event to the buffered firer, so that
        /// RichTextBox_TextChanged does the work.
        /// </summary>
        private void RichTextBox_BufferedTextChanged(object sender, TextChangedEventArgs e)
        {
            try
            {
                BufferedTextChangedEventFirer.FireEvent(sender, e);
            }
            catch(Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Reparse and repaint after a text change: it saves an undo state when the trimmed text
        /// differs from the top state, recomputes Selection for a bare caret, and reports the
        /// change as output or queues it.
        /// </summary>
        private void RichTextBox_TextChanged(object sender, EventArgs e)
        {
            try
            {
                TextRange fullTextRange = new TextRange(RichTextBox.Document.ContentStart, RichTextBox.Document.ContentEnd);
                // Formatting is cleared before the undo comparison and repaint, so leftover colors
                // cannot survive on edited text.
                ClearFormatting();
                if (UndoStack.Count == 0 || fullTextRange.Text.Trim() != UndoStack.Peek().Text.Trim())
                {
                    SaveUndoState();
                }

                UpdateFunctionHighlighting();

                // With no stored selection text and only a caret, Selection is recomputed so that
                // it follows the caret after typing.
                if (!Selection.HasText && RichTextBox.Selection != null && RichTextBox.Selection.IsEmpty)
                {
                    UpdateEditRange();
                }

                // Passing false lets a focused box queue the change instead of raising
                // OutputChanged immediately.
                TriggerOutputChanged(false);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void RichTextBox_BufferedSelectionChanged(object sender, RoutedEventArgs e)
        {
            try
            {
                // Forwarder subscribed to the RichTextBox; RichTextBox_SelectionChanged runs when
                // the firer fires or is flushed.
                BufferedSelectionChangedEventFirer.FireEvent(sender, e);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void RichTextBox_SelectionChanged(object sender, EventArgs e)
        {
            try
            {
                // The single effect of a selection change is recomputing Selection and its
                // highlight.
                UpdateEditRange();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void RichTextBox_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            try
            {
                if (IsVisible)
                {
                    // Repeats the repaint that UpdateFunctionHighlighting skipped while the
                    // control was hidden.
                    UpdateFunctionHighlighting();
                }
            }
            catch(Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        #endregion

        #region Double Click

        /// <summary>
        /// Records the click count and starts the delay timer on the second click; a single click
        /// stops any pending timer.
        /// </summary>
        private void RichTextBox_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            try
            {
                _clickCount = e.ClickCount;
                if (e.ClickCount >= 2 && !_timer.IsEnabled)
                {
                    // Start a 200 millisecond timer to wait for the MoseUp even to fire.  May not fire at all if
                    // the code does not have a name.
                    _timer.Interval = _clickDelay;
                    // The Tick handler is subscribed when the timer starts and removed again in
                    // TimerTick.
                    _timer.Tick += TimerTick;
                    _timer.Start();
                }
                else if (e.ClickCount < 2)
                {
                    // If double click occurs to fast, stop the timer to allow other events to fire
                    _timer.Stop();
                }

                if (e.ClickCount == 2)
                {
                    // Marking the second click handled keeps the RichTextBox from running its own
                    // double-click word selection.
                    e.Handled = true;
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Acts only when the last recorded count is still 2. Example: a third click inside the
        /// delay sets _clickCount to 3, so the tick ends without selecting anything.
        /// </summary>
        private void TimerTick(object sender, EventArgs e)
        {
            try
            {
                _timer.Stop();
                _timer.Tick -= TimerTick;

                if (_clickCount == 2)
                {
                    OnMouseDoubleClick();
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Selects a whole code when the caret lies on its name. It reads the one character after
        /// the caret, requires exactly one block there, checks that the caret is inside that
        /// block's name range, and selects the block through one past its End.
        /// </summary>
        private void OnMouseDoubleClick()
        {
            try
            {
                if (RichTextBox.Selection.Start == null || 
                    RichTextBox.Selection.Start.GetPositionAtOffset(1, LogicalDirection.Forward) == null)
                {
                    return;
                }

                List<FqlCodeBlock> fqlCodeBlocks = GetFqlCodeBlocks(new TextRange(RichTextBox.Selection.Start, RichTextBox.Selection.Start.GetPositionAtOffset(1, LogicalDirection.Forward)));
                if (fqlCodeBlocks == null || fqlCodeBlocks.Count != 1)
                {
                    return;
                }

                FqlCodeBlock fqlCodeBlock = fqlCodeBlocks[0];
                if (fqlCodeBlock == null || !(fqlCodeBlock.HasName && fqlCodeBlock.NameRange.Contains(RichTextBox.Selection.Start)))
                {
                    return;
                }

                SetSelection(new TextRange(fqlCodeBlock.Start, fqlCodeBlock.End.GetPositionAtOffset(1, LogicalDirection.Forward)));
            }
            catch(Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        #endregion

        #region Validation


        /// <summary>
        /// Reports the routed command as unavailable and stops its routing; usable as a CanExecute
        /// handler for commands the box must not run.
        /// </summary>
        private void BlockTheCommand(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = false;
            e.Handled = true;
        }

        public void ResetLogging()
        {
            // Lets the next text input log the edit event once more.
            _textInputLogged = false;
        }

        #endregion

        #region Fake Caret

        /// <summary>
        /// Hides the fake caret, then shows it at the native caret's rectangle only in
        /// painted-highlight mode when no range is highlighted. An empty rectangle, which the
        /// earlier note says a hidden control returns, leaves it hidden.
        /// </summary>
        private void UpdateFakeCaret()
        {
            try
            {
                // Hide the fake caret first
                Caret.Visibility = Visibility.Hidden;

                if (UseBackgroundHighlight)
                {
                    // If we don't have a highlighted section, get the caret rectangle and show the fake caret
                    if (Selection.Range == null || Selection.Range.IsEmpty)
                    {
                        Rect rect = RichTextBox.CaretPosition.GetCharacterRect(LogicalDirection.Forward);

                        if (!rect.IsEmpty)
                        {
                            Canvas.SetLeft(Caret, rect.Location.X);
                            Canvas.SetTop(Caret, rect.Location.Y);
                            Caret.Visibility = Visibility.Visible;
                        }
                    }
                }
            }
            catch (Exception exc)
            {
                TPLogger.Error(exc);
            }
        }

        #endregion
    }
}
