/*
 * Maps cursor names from the chart to WPF cursors. Standard names come from a fixed
 * case-insensitive table. Drawing-tool names are loaded from .cur files embedded in this assembly
 * the first time they are asked for. Every lookup result is cached, including null for an unknown
 * name or a failed load, so later calls only hit the dictionary. One lock serializes every read
 * and write of that cache.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows;
using System.Windows.Input;

namespace BelreVo.Platform.WelleDor
{
    class WelleDorCursor
    {
        /// <summary>
        /// Guards s_cursors, a plain Dictionary that GetCursor both reads and grows.
        /// </summary>
        static readonly object s_cursorLock = new object();
        /// <summary>
        /// Keys compare ordinal case-insensitively, so "arrow" and "Arrow" both return
        /// Cursors.Arrow.
        /// </summary>
        static Dictionary<string, Cursor> s_cursors = new Dictionary<string, Cursor>(StringComparer.OrdinalIgnoreCase)
        {
            {"ARROW",       Cursors.Arrow},
            {"CROSS",       Cursors.Cross},
            {"SIZEWE",      Cursors.SizeWE},
            {"SIZENS",      Cursors.SizeNS},
            {"IBEAM",       Cursors.IBeam},
            {"WAIT",        Cursors.Wait},
            {"UPARROW",     Cursors.UpArrow},
            {"SIZEALL",     Cursors.SizeAll},
            {"SIZENWSE",    Cursors.SizeNWSE},
            {"SIZENESW",    Cursors.SizeNESW},
            {"HELP",        Cursors.Help},
            {"APPSTARTING", Cursors.AppStarting},
            {"NO",          Cursors.No},
            {"HAND",        Cursors.Hand},
        };

        static Cursor FromResourceName(string fileName)
        {
            try
            {
                // The file name becomes the last segment of a pack URI into this assembly's
                // Cursors folder. For example, "rotate.cur" resolves to
                // component/Cursors/rotate.cur.
                return new Cursor(Application.GetResourceStream(new Uri(string.Format("pack://application:,,,/BelreVo.Platform.WelleDor;component/Cursors/{0}", fileName), UriKind.Absolute)).Stream);
            }
            catch (IOException)
            {
                // A resource that fails with IOException yields null instead of throwing, and
                // GetCursor then caches that null.
                return null;
            }
        }

        /// <summary>
        /// Callers must handle a null result, which means either an unknown name or a cursor file
        /// that could not be loaded.
        /// </summary>
        public static Cursor GetCursor(string cursorName)
        {
            lock (s_cursorLock)
            {
                Cursor csr;
                // A null cursorName throws ArgumentNullException here, because the dictionary does
                // not accept null keys.
                if (s_cursors.TryGetValue(cursorName, out csr))
                    return csr;

                // Upper-casing the name makes the drawing-tool names case-insensitive, like the
                // dictionary lookup.
                switch (cursorName.ToUpperInvariant())
                {
                    case "ROTATE": csr = FromResourceName("rotate.cur"); break;
                    case "DRAW_AVG": csr = FromResourceName("CURS_AVG.cur"); break;
                    case "DRAW_STDDEV": csr = FromResourceName("CURS_Avg_Std_Dev.cur"); break;
                    case "DRAW_CIRCLE": csr = FromResourceName("CURS_Circle.cur"); break;
                    case "DRAW_FIB": csr = FromResourceName("CURS_Fibonacci.cur"); break;
                    case "DRAW_FIB_ARC": csr = FromResourceName("CURS_Fibonacci_Arc.cur"); break;
                    case "DRAW_FIB_FAN": csr = FromResourceName("CURS_Fibonacci_Fan.cur"); break;
                    case "DRAW_FIB_TIME": csr = FromResourceName("CURS_Fibonacci_Time.cur"); break;
                    case "DRAW_GANN_FAN": csr = FromResourceName("CURS_Gann_Fan.cur"); break;
                    case "DRAW_HORIZONTAL": csr = FromResourceName("CURS_Horiz_Ref.cur"); break;
                    case "DRAW_MEDIAN": csr = FromResourceName("CURS_MED.cur"); break;
                    case "DRAW_REGRESSION": csr = FromResourceName("CURS_Regression.cur"); break;
                    case "DRAW_TEXT": csr = FromResourceName("CURS_Textbox.cur"); break;
                    case "DRAW_VERTICAL": csr = FromResourceName("CURS_Vert_Ref.cur"); break;
                    case "DRAW_ZOOM": csr = FromResourceName("CURS_Zoom.cur"); break;
                    case "DRAW_PRICE_CHANGE_TOOL": csr = FromResourceName("CURS_Cgng_Delta.cur"); break;
                    case "DRAW_QUADRANT_LINES": csr = FromResourceName("CURS_Quadrant.cur"); break;
                    case "DRAW_TIRONE_LEVELS": csr = FromResourceName("CURS_Tirone.cur"); break;
                    case "DRAW_ARROW": csr = FromResourceName("CURS_Arrow.cur"); break;
                    case "DRAW_RECTANGLE": csr = FromResourceName("CURS_Rectangle.cur"); break;
                    default: csr = null; break;
                }
                
                // This Add cannot hit a duplicate key, because the same name in any casing was
                // already caught by TryGetValue under the same lock. For example, a first call
                // with "foo" stores null under "FOO", and a later "Foo" returns that null without
                // reaching the switch.
                s_cursors.Add(cursorName.ToUpperInvariant(), csr);
                return csr;
            }
        }
    }
}
