/*
 * Previews an active field by writing its output straight into the PowerPoint text, recoloring the
 * written ranges green, and undoing all of it when the preview is cleared. Insert mode adds new
 * text at the selection. Clearing it restores the recorded font colors, then either empties the
 * ranges or, in a blank table cell, deletes the ranges that a CoiEvent finds by guid. Finally the
 * caret goes back to its recorded offset. Edit mode replaces an existing field by guid and, on
 * clearing, writes the previous ticker, formula, format and layout back. Each show call clears any
 * earlier preview first, and ClearPreview always resets the shared state afterwards.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using BelreVo.Interop.CoiDirector;
using BelreVo.Interop.CoiEvent;
using BelreVo.Utilities.Office.PowerPoint;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.TaskPane.Lib.PowerPoint
{
    public class PowerPointTextPreviewer : IPowerPointPreviewer
    {
        #region Public Methods

        public void ShowInsertPreview(PowerPointOutputText output)
        {
            try
            {
                // An earlier preview is undone before new text is written, so at most one preview
                // exists at a time.
                ClearPreview();

                // The flag is set before anything is written, so if the output fails partway, a
                // later ClearPreview still tries to undo whatever was written.
                _hasPreview = true;
                _previewMode = PreviewMode.Insert;

                using (new SidebarFocusSuspender())
                {
                    if (Globals.PowerPointApplication.HasTextSelection && Globals.PowerPointApplication.IsSelectionInShapeRange)
                    {
                        // deactivate the selection to get the characters to indicate that something is selected
                        var textRange = Globals.PowerPointApplication.SelectedTextRange;
                        textRange.Characters(0, 0);
                        //if the shape is currently empty this preview can interfere with the dynamic sizing so keep a
                        //placeholder to maintain sizing and remove it in the ClearPreview
                        if (Globals.PowerPointApplication.SelectedTextFrame.AutoSize != PpAutoSize.ppAutoSizeNone &&
                            Globals.PowerPointApplication.SelectedTextFrameTextRange.Text == "")
                        {
                            _requiresPlaceholderSpaceToMaintainFontSize = true;
                        }
                        // The caret position before insertion. ClearPreview selects a zero-length
                        // range at this offset to put the caret back; it stays -1 when there was
                        // no text selection inside a shape.
                        _previousState.Offset = textRange.Start;
                        //When placed in a table cell the dynamic sizing in the ClearPreview can cause a pptDataError NRE
                        //the only easy workaround is to keep track if we are in a Table with some blank text and revert 
                        //back to the old functionality to avoid the NRE
                        var tableCellTextRange = Globals.PowerPointApplication.SelectedTableCellTextRange;
                        // Only a table cell whose text is empty or whitespace takes the guid-based
                        // clearing path; a cell with text uses the ordinary range clearing.
                        _isInTableCell = tableCellTextRange != null && string.IsNullOrWhiteSpace(tableCellTextRange.Text);
                    }
                    //pass false so the cursor isn't moved and so it won't place the checkmark
                    output.OutputToPowerPoint(false, out string guid, out List<TextRange> textRanges);
                    // The guid is needed only by the table-cell clearing path, which finds the
                    // inserted ranges through it.
                    _previousState.Guid = guid;
                    // Changing a lot of text and then changing its color will crash Powerpoint
                    if ((Globals.PowerPointApplication.SelectedTextFrame.AutoSize == PpAutoSize.ppAutoSizeNone) || 
                        Globals.PowerPointApplication.SelectedTextFrameTextRange.Text.Length < 2500)
                    {
                        // Colors are recorded before ColorText overwrites them, one per range in
                        // the same order, so clearing can restore them by index. When this block
                        // is skipped, FontColors stays empty and clearing leaves colors alone.
                        _previousState.AddFontColors(textRanges);
                        ColorText(textRanges);
                    }
                    // These ranges are what the non-table clearing path empties or fills with the
                    // placeholder.
                    _previewTextRange = textRanges;
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex, "ShowInsertPreview");
            }
        }

        public void ShowEditPreview(PowerPointOutputText output, string guid, string previousTicker, string previousFormula, string previousFormat, string previousLayout)
        {
            try
            {
                ClearPreview();

                _hasPreview = true;
                _previewMode = PreviewMode.Edit;
                // The field's values before the edit are kept so ClearPreview can rebuild the
                // original output and write it back over the same guid.
                _previousState.Set(previousTicker, previousFormula, previousFormat, previousLayout, guid);

                using (new SidebarFocusSuspender())
                {
                    output.ReplaceInPowerPoint(guid, out List<TextRange> textRange);
                    _previousState.AddFontColors(textRange);
                    ColorText(textRange);
                    _previewTextRange = textRange;
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex, "ShowEditPreview");
            }
        }

        public void ClearPreview()
        {
            // With no preview this does nothing, so repeated calls and Dispose after a clear are
            // harmless.
            if (_hasPreview)
            {
                try
                {
                    if (_previewMode == PreviewMode.Insert)
                    {
                        if (_isInTableCell)
                        {
                            var coiEvent = new CoiEventImplClass() as ICoiEvent;

                            TPLogger.Debug($"previous guid: {_previousState.Guid}");
                            // Without a guid the inserted ranges cannot be found, so the preview
                            // cannot be removed on this path.
                            if (coiEvent == null || string.IsNullOrEmpty(_previousState.Guid))
                            {
                                throw new ApplicationException("Unable to restore ActiveField");
                            }
                            coiEvent.ActionID = "AF.PPTRestoreAFByGUID";
                            coiEvent.SetProperty("GUID", _previousState.Guid);
                            Globals.CoiDirector.PostCoiEvent(coiEvent);
                            // RESULT and TEXTRANGES are read from the same event object after
                            // posting, so PostCoiEvent must have filled them in by the time it
                            // returns.
                            if ((bool)coiEvent.GetProperty("RESULT"))
                            {
                                var textRanges = ConvertTextRangeObjectArrayToList((object[])coiEvent.GetProperty("TEXTRANGES"));
                                for (var i = 0; i < textRanges.Count; i++)
                                {
                                    // Ranges past the number of recorded colors keep the preview
                                    // color until deleted.
                                    if (_previousState.FontColors.Count > i)
                                    {
                                        textRanges[i].Font.Color.RGB = _previousState.FontColors[i];
                                    }
                                    textRanges[i].Delete();
                                }
                            }
                            else
                            {
                                throw new ApplicationException("Failed to get TEXTRANGES to clear preview");
                            }
                        }
                        else
                        {
                            if (_previewTextRange is not null)
                            { 
                                foreach (var (tr, i) in _previewTextRange.Select((tr, i) => (tr, i)))
                                {
                                    if (tr is not null)
                                    {
                                        if (_previousState.FontColors.Count > i)
                                        {
                                            tr.Font.Color.RGB = _previousState.FontColors[i];
                                        }
                                        // A single space keeps an auto-sized, previously empty
                                        // frame at its size; in every other case the inserted text
                                        // is removed completely.
                                        if(_requiresPlaceholderSpaceToMaintainFontSize)
                                        {
                                            //for dynamically sized objects with no text this will keep the size correct while not leaving
                                            //a leftover space
                                            tr.Text = " ";
                                        }
                                        else
                                        {
                                            tr.Text = "";
                                        }
                                    }
                                }
                            }
                            // -1 is the reset value meaning no caret position was recorded.
                            if (_previousState.Offset >= 0)
                            {
                                using (new SidebarFocusSuspender())
                                {
                                    var selectedRange = Globals.PowerPointApplication.SelectedTextFrameTextRange;
                                    // If no text frame is selected any more, the caret is simply
                                    // not restored.
                                    selectedRange?.Characters(_previousState.Offset, 0).Select();
                                }
                            }
                        }
                    }
                    else if (_previewMode == PreviewMode.Edit)
                    {
                        var previousOutput = new PowerPointOutputText(_previousState.Ticker, _previousState.Formula, _previousState.Format, _previousState.Layout);
                        // The previous field is written back first. Then the rewritten ranges get
                        // their recorded colors.
                        previousOutput.ReplaceInPowerPoint(_previousState.Guid, out List<TextRange> textRange);
                        // Colors are matched by index to the rewritten ranges, so the previous
                        // output must yield its ranges in the same order as the preview did.
                        if (textRange is not null)
                        {
                            foreach (var (tr, i) in textRange.Select((tr, i) => (tr, i)))
                            {
                                if (tr is not null && _previousState.FontColors.Count > i)
                                {
                                    tr.Font.Color.RGB = _previousState.FontColors[i];
                                }
                            }
                        }
                    }
                    else
                    {
                        throw new ApplicationException("Unknown preview mode");
                    }
                }
                catch (Exception ex)
                {
                    TPLogger.Error(ex, "ClearPreview");
                }

                // Runs even when clearing failed and was logged, so a failed clear is not tried
                // again and the next preview starts from clean state.
                ResetPreviousData();
            }
        }
        #endregion

        #region Private Methods

        /// <summary>
        /// _previewMode is not reset here; it is always set again by the next show call.
        /// </summary>
        private void ResetPreviousData()
        {
            _hasPreview = false;
            _previewTextRange = null;
            _requiresPlaceholderSpaceToMaintainFontSize = false;
            _isInTableCell = false;
            _previousState.Reset();
        }

        private void ColorText(List<TextRange> textRanges)
        {
            if (textRanges is null)
            {
                return;
            }

            // ToArgb includes an alpha byte, which the mask removes. Both colors have equal red
            // and blue values, so they come out the same whichever of those bytes PowerPoint reads
            // as red.
            var lightPreviewColor = Color.LightGreen.ToArgb() & 0x00FFFFFF;
            var darkPreviewColor = Color.Green.ToArgb() & 0x00FFFFFF;

            foreach (var textRange in textRanges)
            {
                // PowerPoint keeps red in the low byte, green in the next and blue in the third,
                // which is why red is read with the 255 mask.
                var argb = textRange.Font.Color.RGB;
                var r = argb & 255;
                var g = (argb >> 8) & 255;
                var b = (argb >> 16) & 255;
                // Weighted brightness, inverted: black text gives 1 and gets dark green; white
                // (255, 255, 255) gives 0 and gets light green; pure red gives 1 - 0.299 = 0.701
                // and gets dark green.
                var darkness = 1 - ((0.299 * r) + (0.587 * g) + (0.114 * b)) / 255; // http://en.wikipedia.org/wiki/Luma_(video)

                if (darkness > 0.5)
                {
                    textRange.Font.Color.RGB = darkPreviewColor;
                }
                else
                {
                    textRange.Font.Color.RGB = lightPreviewColor;
                }
            }
        }

        /// <summary>
        /// An element that is not a TextRange makes the cast throw; in ClearPreview that is caught
        /// and logged like any other failure.
        /// </summary>
        private List<TextRange> ConvertTextRangeObjectArrayToList(object[] textRangeObjects)
        {
            if (textRangeObjects is null)
            {
                throw new ArgumentNullException(nameof(textRangeObjects));
            }

            var convertedTextRanges = new List<TextRange>();

            foreach (var textRange in textRangeObjects)
            {
                convertedTextRanges.Add((TextRange)textRange);
            }
            return convertedTextRanges;
        }
        #endregion

        #region Private Classes
        
        /// <summary>
        /// The data needed to undo one preview: the edit-mode field values, the field guid, the
        /// caret offset and the original font colors.
        /// </summary>
        public class ActiveFieldState
        {
            public void Set(string ticker, string formula, string format, string layout, string guid)
            {
                Ticker = ticker;
                Formula = formula;
                Format = format;
                Layout = layout;
                Guid = guid;
            }

            public void Reset()
            {
                Ticker = Formula = Format = Layout = Guid = null;
                Offset = -1;
                // A new list replaces the old one rather than clearing it, so a list obtained
                // before Reset is left untouched.
                FontColors = new List<int>();
            }

            public string Ticker { get; set; }

            public string Formula { get; set; }

            public string Format { get; set; }

            public string Layout { get; set; }

            public string Guid { get; set; }

            public int Offset { get; set; } = -1;

            public List<int> FontColors { get; set; } = new List<int>();

            /// <summary>
            /// Colors are appended, never replaced, so only Reset keeps a second preview from
            /// mixing in the first one's colors.
            /// </summary>
            public void AddFontColors(List<TextRange> textRanges)
            {
                //gets the font color by setting a characters range so the color won't change
                textRanges.ForEach(tr =>
                {
                    // A zero-length range at the first character gives that character's color
                    // without selecting or altering the text.
                    var range = tr.Characters(1, 0);
                    FontColors.Add(range.Font.Color.RGB);
                });
            }
        }
        #endregion

        private bool _hasPreview;
        private List<TextRange> _previewTextRange;
        private bool _requiresPlaceholderSpaceToMaintainFontSize = false;
        private bool _isInTableCell = false;
        private ActiveFieldState _previousState = new ();
        private enum PreviewMode
        {
            Insert,
            Edit
        }
        /// <summary>
        /// Defaults to Insert, the first enum member, until a show call sets it.
        /// </summary>
        private PreviewMode _previewMode;
        #region IPowerPointPreviewer
        public bool HasPreview => _hasPreview;
        #endregion

        /// <summary>
        /// Disposing removes any preview still shown.
        /// </summary>
        public void Dispose() => ClearPreview();
    }
}
