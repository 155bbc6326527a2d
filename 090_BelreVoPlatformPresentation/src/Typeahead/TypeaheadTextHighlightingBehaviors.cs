/*
 * Attached properties that colour the parts of a TextBlock's text matching a search pattern.
 * Setting WantHighlighting to true hooks the block's Initialized event. The handler splits Text
 * around each case-insensitive match by wrapping matches in line breaks, then reads the pieces
 * back line by line. It rebuilds Inlines with matching pieces coloured by HighlightBrush.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;

namespace BelreVo.Platform.Presentation.Typeahead
{
    class TypeaheadTextHighlightingBehaviors
    {
        #region SearchPattern

        /// <summary>
        /// Pattern to highlight. While it is null, the Initialized handler leaves the text
        /// untouched.
        /// </summary>
        public static readonly DependencyProperty SearchPatternProperty =
            DependencyProperty.RegisterAttached("SearchPattern", typeof(string), typeof(TypeaheadTextHighlightingBehaviors), new UIPropertyMetadata(null));

        public static string GetSearchPattern(TextBlock obj)
        {
            return (string)obj.GetValue(SearchPatternProperty);
        }

        public static void SetSearchPattern(TextBlock obj, string value)
        {
            obj.SetValue(SearchPatternProperty, value);
        }

        #endregion

        #region WantHighlighting

        public static readonly DependencyProperty WantHighlightingProperty =
            DependencyProperty.RegisterAttached("WantHighlighting", typeof(bool), typeof(TypeaheadTextHighlightingBehaviors), new UIPropertyMetadata(false, OnWantHighlightingChanged));

        public static bool GetWantHighlighting(TextBlock obj)
        {
            return (bool)obj.GetValue(WantHighlightingProperty);
        }

        public static void SetWantHighlighting(TextBlock obj, bool value)
        {
            obj.SetValue(WantHighlightingProperty, value);
        }

        #endregion

        #region HighlightBrush
        public static readonly DependencyProperty HighlightBrushProperty =
            DependencyProperty.RegisterAttached("HighlightBrush", typeof(Brush), typeof(TypeaheadTextHighlightingBehaviors), new FrameworkPropertyMetadata(null));

        public static Brush GetHighlightBrush(DependencyObject d)
        {
            return (Brush)d.GetValue(HighlightBrushProperty);
        }

        public static void SetHighlightBrush(DependencyObject d, Brush value)
        {
            d.SetValue(HighlightBrushProperty, value);
        }
        #endregion

        /// <summary>
        /// Hooks or unhooks the handler; removal works because delegates for the same static method
        /// compare equal. The work happens only at Initialized, so later changes to Text or
        /// SearchPattern are not highlighted again.
        /// </summary>
        private static void OnWantHighlightingChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            var textBlock = sender as TextBlock;
            if (textBlock != null)
            {
                if ((bool)e.NewValue)
                {
                    textBlock.Initialized += new EventHandler(textBlock_Initialized);
                }
                else {
                    textBlock.Initialized -= new EventHandler(textBlock_Initialized);
                }
            }
        }

        private static void textBlock_Initialized(object sender, EventArgs e)
        {
            var textBlock = sender as TextBlock;
            string text = textBlock.Text;

            var regExpression = new MatchEvaluator(ReplaceRegex);

            var inlines = new List<Inline>();

            if (GetSearchPattern(textBlock) == null) return;
            //For some reason we end up with "results-highlight\nresults-highlight" when highlighting search terms that start with a number if we don't escape them
            string searchPattern = Regex.Escape(GetSearchPattern(textBlock));

            // Text "Apple pie" with pattern "app" becomes a line break, "App", a line break, "le
            // pie". That is read back as the lines "", "App" and "le pie". "App" equals the
            // pattern ignoring case and is coloured; the empty line becomes an empty Run. Line
            // breaks already in Text are lost, since the runs are joined without them.
            using (var sourceReader = new StringReader(Regex.Replace(text, searchPattern, regExpression, RegexOptions.IgnoreCase | RegexOptions.Compiled)))
            {
                string line;
                while ((line = sourceReader.ReadLine()) != null)
                {
                    if (string.Equals(line, GetSearchPattern(textBlock), StringComparison.CurrentCultureIgnoreCase))
                    {
                        var run = new Run(line);
                        run.Foreground = TypeaheadTextHighlightingBehaviors.GetHighlightBrush(textBlock);
                        inlines.Add(run);
                    }
                    else {
                        inlines.Add(new Run(line));
                    }
                }
            }
            // The old inlines are replaced only after all pieces are built.
            textBlock.Inlines.Clear();
            textBlock.Inlines.AddRange(inlines);
        }

        /// <summary>
        /// Surrounds each match with line breaks so that ReadLine returns it as its own line.
        /// </summary>
        private static string ReplaceRegex(Match m)
        {
            return string.Format("\n{0}\n", m.Value);
        }
    }
}
