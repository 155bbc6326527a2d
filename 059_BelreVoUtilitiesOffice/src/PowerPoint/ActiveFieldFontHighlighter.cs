/*
 * Colours the text of each PowerPoint active field temporarily and later puts the original colours
 * back. TurnOnHighlighting stores, under each field GUID, a ColorRuns snapshot for every one of
 * the field's text ranges, then paints those ranges one colour. TurnOffHighlighting repaints each
 * field's ranges from its snapshots and then empties the store. The store is static and shared, so
 * On must come before Off; a second On before Off replaces the snapshots with the highlight
 * colour. Errors are logged, not thrown.
 */
using System;
using System.Collections.Generic;
using BelreVo.Interop.CoiDirector;
using Microsoft.Office.Interop.PowerPoint;
namespace BelreVo.Utilities.Office.PowerPoint
{
    public static class ActiveFieldFontHighlighter
    {
        /// <summary>
        /// Maps a field GUID to one ColorRuns per text range, in the same order as the field's
        /// TextRanges.
        /// </summary>
        private static readonly Dictionary<string, List<ColorRuns>> _colorStore = new Dictionary<string, List<ColorRuns>>();

        /// <summary>
        /// Run-length record of a text range's colours, so that mixed-colour text can be repainted
        /// character by character.
        /// </summary>
        private class ColorRuns
        {
            private class ColorLengthPair
            {
                public ColorLengthPair(int color, int length)
                {
                    Color = color;
                    Length = length;
                }

                public int Color { get; private set; }
                public int Length { get; private set; }
            }

            private readonly List<ColorLengthPair> _runs;
            private readonly int _characterCount;

            public ColorRuns(TextRange textRange)
            {
                _characterCount = textRange.Count;
                // A non-negative RGB is taken as one colour for the whole range; any other value
                // makes the code read the colour of each character.
                if (textRange.Font.Color.RGB >= 0)
                {
                    _runs = new List<ColorLengthPair>{new ColorLengthPair(textRange.Font.Color.RGB, _characterCount)};
                    return;
                }

                _runs = new List<ColorLengthPair>();
                var length = 0;
                // -1 marks that no run has started yet. For example, colours A,A,B give the runs
                // (A,2),(B,1).
                var lastColor = -1;
                foreach (TextRange charTextRange in textRange.Characters())
                {
                    var color = charTextRange.Font.Color.RGB;
                    if (color == lastColor)
                        length++;
                    else
                    {
                        if (lastColor != -1)
                            _runs.Add(new ColorLengthPair(lastColor, length));
                        lastColor = color;
                        length = 1;
                    }
                }
                // The last run is added after the loop. For a range with no characters, this adds
                // (-1,0).
                _runs.Add(new ColorLengthPair(lastColor, length));
            }

            internal void PaintTextRange(TextRange textRange)
            {
                if (_runs.Count < 1)
                {
                    textRange.Font.Color.RGB = 0;
                    return;
                }
                if (_runs.Count == 1)
                {
                    textRange.Font.Color.RGB = _runs[0].Color;
                    return;
                }
                // Walks the characters and moves on to the next run after Length characters. The
                // last run is never left, so it colours any extra characters: runs (A,2),(B,1) on
                // four characters give A,A,B,B.
                var currentPair = 0;
                var currentPairChars = 0;
                var currentColor = _runs[0].Color;
                foreach (TextRange charTextRange in textRange.Characters())
                {
                    charTextRange.Font.Color.RGB = currentColor;
                    currentPairChars++;
                    if (currentPairChars >= _runs[currentPair].Length && currentPair < _runs.Count - 1)
                    {
                        currentPair++;
                        currentPairChars = 0;
                        currentColor = _runs[currentPair].Color;
                    }
                }
            }
        }

        /// <summary>
        /// For example, "255" gives 255, while text that is not an integer, such as "red", gives
        /// 444.
        /// </summary>
        public static int GetColorForActiveFieldHighlighting(string color)
        {
            return int.TryParse(color, out var col) 
                ? col
                : 444;
        }

        public static void TurnOnHighlighting(ICoiDirectorInternal coiDirector, PowerPointApplication pptApp, int color)
        {
            try
            {
                foreach (ActiveFieldSelection activeField in PowerPointActiveObjectSelectionFactory.GetAllActiveFields(coiDirector,
                             pptApp))
                {
                    var colorRuns = new List<ColorRuns>();
                    foreach (TextRange textRange in activeField.TextRanges)
                    {
                        // The snapshot must be taken before the next line overwrites the colour,
                        // or the original would be lost.
                        colorRuns.Add(new ColorRuns(textRange));
                        textRange.Font.Color.RGB = color;
                    }
                    // Replaces any earlier snapshot for the same GUID.
                    _colorStore[activeField.Guid] = colorRuns;
                }
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        public static void TurnOffHighlighting(ICoiDirectorInternal coiDirector, PowerPointApplication pptApp)
        {
            try
            {
                foreach (ActiveFieldSelection activeField in PowerPointActiveObjectSelectionFactory.GetAllActiveFields(coiDirector,
                             pptApp))
                {
                    // Fields with no snapshot, such as fields not present at TurnOn, are left as
                    // they are.
                    if (!_colorStore.ContainsKey(activeField.Guid))
                        continue;
                    var colorRuns = _colorStore[activeField.Guid];
                    // Colours are put back only if the field still has as many text ranges as when
                    // it was recorded; otherwise it keeps the highlight colour.
                    if (colorRuns.Count == activeField.TextRanges.Count)
                    {
                        for (var j = 0; j < activeField.TextRanges.Count; j++)
                        {
                            var colorRun = colorRuns[j];
                            var textRange = activeField.TextRanges[j];
                            colorRun.PaintTextRange(textRange);
                        }
                    }
                }
                // Emptied after the loop, so snapshots for fields that no longer exist are
                // dropped. If an exception stops the loop, this is skipped and the store is kept.
                _colorStore.Clear();
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }
    }
}
