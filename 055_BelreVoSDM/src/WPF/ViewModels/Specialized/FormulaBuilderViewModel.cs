/*
 * Maintains a formula being built in the UI, along with a caret position, a selection range and a
 * late-bound collection of linked parts. Typed characters arrive from a global keyboard hook.
 * ShouldHandleKeyStroke filters them, and they are replayed through AppendChar on the main
 * dispatcher, which inserts text or performs backspace and delete edits on Formula. AppendLink
 * inserts a quoted or adjusted source value at the caret and asks an external COM object how many
 * pieces the formula now has. It then either records a linked part or rolls the formula back.
 * Edits go through the Formula and CaretIndex setters, so each change raises property
 * notifications for the bound view.
 */
using System;
using System.Globalization;
using System.Windows.Forms;
using System.Windows.Input;
using System.Windows.Threading;
using EvtaTra.Utilities;
using DMUtilities;
using BelreVo.SDM.BeldeRix;
using BelreVo.SDM.WPF.KeyHandlers;
using BelreVo.SDM.WPF.Model.General;
using BelreVo.SDM.WPF.Model.Interface;
using SDMUtilities.Models;
using SDMUtilities.Utilities;
using Logger = EvtaTra.Utilities.Logger;
using KeyEventArgs = System.Windows.Forms.KeyEventArgs;
using MessageBox = System.Windows.Forms.MessageBox;

namespace BelreVo.SDM.WPF.ViewModels.Specialized
{
    public sealed class FormulaBuilderViewModel : SdmViewModelBase
    {
        /// <summary>
        /// Code compared against AppendChar's param to select the backspace branch, and against
        /// typed characters in ShouldHandleKeyStroke so that backspace is never inserted as text.
        /// </summary>
        private const Int32 VkBack = 0x08;
        /// <summary>
        /// Code compared against AppendChar's param to select the forward-delete branch.
        /// </summary>
        private const int VkDelete = 0x2E;
        /// <summary>
        /// Character offset into Formula where inserts and single-character deletes happen; the
        /// Insert and Substring calls in the edit methods need it between 0 and Formula.Length.
        /// </summary>
        private int _caretIndex;

        private string _formula;
        private bool _isFormulaBuilderAvailable;

        /// <summary>
        /// Late-bound collection of linked parts. AppendLink creates it on the first recorded link,
        /// and it is set to null whenever the formula is cleared.
        /// </summary>
        public BelreVo.Interop.VBA._Collection LinkedParts;
        private LinkLibWrapper _linkLibPublic;

        /// <summary>
        /// Start offset of the selected text; when SelectionLength is above 0, edits replace the
        /// range from here instead of acting at the caret.
        /// </summary>
        public int SelectionStartIndex
        {
            get { return _selectionStartIndex; }
            set
            {
                _selectionStartIndex = value;
                OnPropertyChanged("SelectionStartIndex");
            }
        }

        public int SelectionLength
        {
            get { return _selectionLength; }
            set
            {
                _selectionLength = value;
                OnPropertyChanged("SelectionLength");
            }
        }

        public bool IsFormulaBuilderAvailable
        {
            get { return _isFormulaBuilderAvailable; }
            set
            {
                // Usage is logged only on a change from false to true, so repeated sets of true
                // record one open event.
                if( (value != _isFormulaBuilderAvailable) && value == true){
                    UsageLogger.Log(SdmUsageEvent.OpenFormulaBuilder);
                }

                _isFormulaBuilderAvailable = value;
                OnPropertyChanged("IsFormulaBuilderAvailable");
                // Makes WPF re-query CanExecute on commands, since IsFormulaReadyForSending
                // depends on this flag.
                CommandManager.InvalidateRequerySuggested();
            }
        }

        public string Formula
        {
            get { return _formula; }
            set
            {
                _formula = value;
                OnPropertyChanged("Formula");
                // Same re-query as for availability, because IsFormulaReadyForSending also depends
                // on the formula text.
                CommandManager.InvalidateRequerySuggested();
            }
        }

        public int CaretIndex
        {
            get { return _caretIndex; }
            set
            {
                _caretIndex = value;
                OnPropertyChanged("CaretIndex");
            }
        }

        /// <summary>
        /// True only when this window's view model is active and the builder is available, with an
        /// active document that is in free-select mode and not in input mode; otherwise keystrokes
        /// are not routed here.
        /// </summary>
        public bool ShouldSendToFormulaBuilder
        {
            get
            {
                return SdmWindowViewModel.IsActiveViewModel
                       && SdmWindowViewModel.ActiveDocument != null
                       && IsFormulaBuilderAvailable
                       && SdmWindowViewModel.ActiveDocument.IsInFreeSelectMode
                       && !SdmWindowViewModel.ActiveDocument.IsInInputMode;
            }
        }

        /// <summary>
        /// Each read builds a new RelayCommand around ClearFormula.
        /// </summary>
        public ICommand ClearFormulaCommand => new RelayCommand(o => ClearFormula());
        
        private int _selectionLength;
        private int _selectionStartIndex;

        /// <summary>
        /// A formula of just "=" counts as empty, matching the state after construction or
        /// ClearFormula.
        /// </summary>
        public bool IsFormulaReadyForSending => IsFormulaBuilderAvailable && !string.IsNullOrEmpty(Formula) && Formula != "=";

        /// <summary>
        /// Starts with "=" and the caret after it, then subscribes to the shared keyboard
        /// controller so keys typed while the document viewer has focus are routed here.
        /// </summary>
        public FormulaBuilderViewModel(SdmWindowViewModel sdmWindowViewModel) : base(sdmWindowViewModel)
        {
            Formula = "=";
            CaretIndex = 1;
            GlobalKeyboardController.Instance.KeyPress += GlobalOnKeyPress;
          
        }
        
        /// <summary>
        /// Marks the event handled at once so later handlers skip it, while the edit itself is
        /// queued on the main dispatcher at Background priority. Passing param 0 sends AppendChar
        /// to its plain insert branch, and an exception inside the queued action is logged rather
        /// than rethrown.
        /// </summary>
        private void GlobalOnKeyPress(object sender, KeyPressEventArgs keyPressEventArgs)
        {
            if (!ShouldHandleKeyStroke(keyPressEventArgs))
            {
                return;
            }

	    //GLOBAL KEY PRESS
            AppEnvironment.BeginInvokeOnMainDispatcher
            (
                () =>
                {
                    try
                    {
                        AppEnvironment.LogKeyboardDebuggingMessage("ForulaBuilderViewModel is handling global keystroke.");
                        AppendChar(keyPressEventArgs.KeyChar.ToString(CultureInfo.InvariantCulture), 0, false);
                    }
                    catch (Exception exception)
                    {
                        Logger.LogError("Formula builder failed to handle key stroke", exception);
                    }
                },
                
                DispatcherPriority.Background                
            );

            keyPressEventArgs.Handled = true;
        }

        /// <summary>
        /// Besides the builder being ready and the document viewer focused, this rejects events
        /// another handler has already handled and each of the listed characters, which therefore
        /// never reach AppendChar.
        /// </summary>
        private bool ShouldHandleKeyStroke(KeyPressEventArgs e)
        {
            return ShouldSendToFormulaBuilder
                   && SdmWindowViewModel.ActiveDocument.DoesDocumentViewerHasFocus()
                   && !e.Handled
                   && e.KeyChar != VkBack
                   && e.KeyChar != '.'
                   && e.KeyChar != 27  // Escape
                   && e.KeyChar != '\r'   // Enter
                   && e.KeyChar != '\t'   // Tab
                   && e.KeyChar != '\n';  // Line feed; new-line
        }
        
        /// <summary>
        /// Created on first access and reused afterwards; it supplies the adjustment text, the COM
        /// object for piece counting and new linked parts.
        /// </summary>
        public LinkLibWrapper LinkLibPublic => _linkLibPublic ?? ( _linkLibPublic = new LinkLibWrapper());

        /// <summary>
        /// When clear is set, the whole formula is replaced with text, with no leading "=" added,
        /// and linked parts are dropped; otherwise param picks backspace, delete or insert. Example
        /// of backspace without a selection: "=12" with caret 3 becomes "=1" with caret 2, and at
        /// caret 0 nothing happens.
        /// </summary>
        public void AppendChar(string text, int param, bool clear)
        {
            Logger.LogDebug("Formula Builder's append char is being called.");

            if (clear)
            {
                Formula = "";
                CaretIndex = 0;
                SelectionLength = 0;
                LinkedParts = null;
                ProcessFormulaWithStringToInsert(text);
            }else if (param == VkBack)
            {
                if (SelectionLength > 0)
                {
                    // As in the delete branch, CaretIndex moves to the start of the removed
                    // selection.
                    ReplaceSelectionWithText("");
                }
                else
                {
                    var position = CaretIndex;
                    if (position == 0)
                    {
                        return;
                    }
                    Formula = Formula.Substring(0, position - 1) + Formula.Substring(position);
                    CaretIndex = position - 1;
                }
            }else if (param == VkDelete)
            {
                if (SelectionLength > 0)
                {
                    ReplaceSelectionWithText("");
                }
                else
                {
                    // Forward delete removes the character at the caret and keeps the caret in
                    // place: "=12" with caret 1 becomes "=2" with caret 1, and at the end of the
                    // text nothing happens.
                    int position = CaretIndex;
                    if (position == Formula.Length)
                        return;
                    Formula = Formula.Substring(0, position) + Formula.Substring(position + 1);
                    CaretIndex = position;
                }
            }
            else
            {
                ProcessFormulaWithStringToInsert(text);
            }
        }

        /// <summary>
        /// The source value is inserted only when CanAppendLink accepts the character before the
        /// caret, and a linked part is then recorded. A non-empty newOperator is applied afterwards
        /// in every case, written over the current selection range. A null source yields an empty
        /// string, so only the operator is applied.
        /// </summary>
        public void AppendLink(SourceWrapper source, string newOperator)
        {
            try
            {
                var startQuote = false;

                var stringToInsert = source == null ? "" : source.UpdateValue.ToString();
               
                if (CanAppendLink(ref startQuote, stringToInsert))
                {
                    var oldFormula = Formula;
                    var oldCaretIndex = CaretIndex;

                    ProcessFormulaWithStringToInsert(ProcessStringToInsert(stringToInsert, startQuote));

                    // The piece count must be nonzero for the link to be kept. A count of 0, which
                    // FmlaPieceCount also returns on any failure, restores the previous formula
                    // and caret and skips the linked part.
                    var pos = FmlaPieceCount(Formula, stringToInsert);
                    if (pos == 0)
                    {
                        Formula = oldFormula;
                        CaretIndex = oldCaretIndex;
                        return;
                    }

                    dynamic itemCreated = LinkLibPublic.NewLinkedPart(source, stringToInsert, pos);

                    if (LinkedParts == null)
                    {
                        LinkedParts = new CompatibleCollection();
                    }

                    object key = itemCreated;
                    object miss = Type.Missing;
                    // work around issue where LinkedParts is late bound and Add method can fail
                    // if parameters' names are specified
                    LinkedParts.Add(ref key, ref miss, ref miss, ref miss); //empty key, before, after, clientdata
                }

                // Add space or new oeprator at formula piece position
                if (!string.IsNullOrEmpty(newOperator))
                {
                    ReplaceSelectionWithText(newOperator);
                }
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to append link to formula builder due to exception: " + e.Message, e);
                //Just ignore the failure of appending link. In worst case, user just won't see updated value.
            }
        }

        /// <summary>
        /// Numbers get the adjustment appended; with an adjustment of "/1000", "12.5" becomes
        /// "12.5/1000". Other text is wrapped in quotes, so Revenue becomes "Revenue". After an
        /// opening quote, the value is closed with a quote and the adjustment follows it.
        /// </summary>
        private string ProcessStringToInsert(string stringToInsert, bool startQuote)
        {
            if (startQuote)
                return stringToInsert + "\"" + LinkLibPublic.AdjustmentXL;

            if (IsNumeric(stringToInsert))
                return stringToInsert + LinkLibPublic.AdjustmentXL;

            return "\"" + stringToInsert + "\"";
        }

        /// <summary>
        /// Null is treated as empty. With a selection the text replaces it; otherwise the text is
        /// inserted at the caret and the caret moves past it, so "=A+B" with caret 2 and "X" gives
        /// "=AX+B" with caret 3.
        /// </summary>
        private void ProcessFormulaWithStringToInsert(string content)
        {
            if (content == null)
            {
                content = "";
            }

            if (SelectionLength > 0)
            {
                ReplaceSelectionWithText(content);
            }
            else
            {
                var position = CaretIndex;
                Formula = Formula.Insert(CaretIndex, content);
                CaretIndex = position + content.Length;
            }
        }

        /// <summary>
        /// Replaces the selected range and puts the caret after the new text: "=12+34" with start
        /// 1, length 2 and text "9" gives "=9+34" with caret 2.
        /// </summary>
        private void ReplaceSelectionWithText(string text)
        {
            Formula = $"{Formula.Substring(0, SelectionStartIndex)}{text}{Formula.Substring(SelectionStartIndex + SelectionLength)}";
            CaretIndex = SelectionStartIndex + text.Length;
        }

        /// <summary>
        /// A link may follow only an operator, '=', '(' or an opening quote; for example, "=A+"
        /// with caret 3 is accepted. An opening quote sets startQuote so that ProcessStringToInsert
        /// closes it. Caret 0 or an empty value is rejected.
        /// </summary>
        private bool CanAppendLink(ref bool startQuote, string stringToInsert)
        {
            if (CaretIndex == 0 || string.IsNullOrEmpty(stringToInsert))
                return false;
            switch (Formula[CaretIndex - 1])
            {
                case '&':
                case '+':
                case '-':
                case '*':
                case '/':
                case '=':
                case '(':
                    return true;
                case '"':
                    startQuote = true;
                    return true;
                default:
                    return false;
            }
        }

        /// <summary>
        /// double.TryParse uses the current culture, so which strings count as numbers depends on
        /// that culture's number format.
        /// </summary>
        private bool IsNumeric(string valueToTest)
        {
            return double.TryParse(valueToTest, out _);
        }

        /// <summary>
        /// Calls FmlaPieceCount by reflection on the COM object from the wrapper, passing the
        /// formula and the inserted piece; a missing object or any exception gives 0, which
        /// AppendLink treats as failure.
        /// </summary>
        private int FmlaPieceCount(string formula, string formulaPiece)
        {
            try
            {
                dynamic dynLinkApp = LinkLibPublic.XLCOMObj();
                if (dynLinkApp == null)
                    return 0;

                var linkAppType = dynLinkApp.GetType();
                return Convert.ToInt32(linkAppType.InvokeMember("FmlaPieceCount", 
                    System.Reflection.BindingFlags.InvokeMethod, null, dynLinkApp, new object[] { formula, formulaPiece}));
            }
            catch (Exception exception)
            {
                Logger.LogError("Failed to invoke FmlaPieceCount on linkApp", exception);
                return 0;
            }
        }

        /// <summary>
        /// Resets to "=" with caret 1 as the constructor does, unlike AppendChar's clear, which
        /// starts from the given text alone.
        /// </summary>
        private void ClearFormula()
        {
            Formula = "=";
            CaretIndex = 1;
            LinkedParts = null;
        }
    }
}
