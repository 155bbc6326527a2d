/*
 * Extension accessors that read MSHTML element, text-range and table-cell properties through
 * interfaces that do not declare them. The element members cast across to the sibling interface
 * and throw InvalidCastException when the object does not implement it. The text-range and
 * table-cell members read the property through dynamic dispatch, which resolves the name on the
 * COM object at run time, and any failure reaches the caller.
 */
using mshtml;
using System;
using System.Diagnostics;

namespace SDMUtilities.Utilities
{
    public static class HtmlPropertyExtensions
    {
        public static int SourceIndex(this IHTMLElement2 obj)
        {
            var cast = obj as IHTMLElement;
            // The check uses is, so an object that is not an element gives InvalidCastException
            // and not a NullReferenceException.
            if (!(obj is IHTMLElement)) throw new InvalidCastException("Obj is not IHTMLElement");
            return cast.sourceIndex;
        }

        /// <summary>
        /// The debugger steps over this method.
        /// </summary>
        [DebuggerStepThrough]
        public static int ClientWidth(this IHTMLElement obj)
        {
            var cast = obj as IHTMLElement2;
            if (!(obj is IHTMLElement2)) throw new InvalidCastException("Obj is not IHTMLElement");
            return cast.clientWidth;
        }

        public static IHTMLElement ParentElement(this IHTMLElement2 obj)
        {
            var cast = obj as IHTMLElement;
            if (!(obj is IHTMLElement)) throw new InvalidCastException("Obj is not IHTMLElement");
            return cast.parentElement;
        }

        public static int OffsetTop(this IHTMLTxtRange obj)
        {
            try
            {
                // Using dynamic lets the call reach offsetTop even though IHTMLTxtRange does not
                // declare it, and a missing member throws at run time.
                dynamic range = obj;
                return range.offsetTop;
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static int OffsetLeft(this IHTMLTxtRange obj)
        {
            try
            {
                dynamic range = obj;
                return range.offsetLeft;
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static int BoundingHeight(this IHTMLTxtRange obj)
        {
            try
            {
                dynamic range = obj;
                return range.boundingHeight;
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static string OuterText(this IHTMLTableCell obj)
        {
            try
            {
                dynamic cell = obj;
                return cell.outerText;
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static int BoundingWidth(this IHTMLTxtRange obj)
        {
            try
            {
                dynamic range = obj;
                return range.boundingWidth;
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
