using System;
using System.Collections.Generic;
using System.Windows.Controls;
using System.Windows.Forms;
using EvtaTra.Utilities;
using TextBox = System.Windows.Controls.TextBox;

namespace BrataRex.InsertFormControls
{
    /// <summary>
    /// A list of image boxes with bulk operations; each bulk call logs and skips a box that throws,
    /// so one failing box never stops the rest from being processed.
    /// </summary>
    public class ImageBoxCollection : List<InsertImageBox>
    {
        private const int InvalidIndex = -1;

        /// <summary>
        /// Gets all the image boxes in this collection and calls the individual
        /// image box's <see cref="InsertImageBox.Reset()"/> to clear out all the 
        /// images and text
        /// </summary>
        public void Reset()
        {
            // Each box is reset inside its own try, so an exception from one box is logged and the
            // loop continues with the next.
            foreach (var insertImageBox in this)
            {
                try
                {
                    insertImageBox.Reset();
                }
                catch (Exception exception)
                {
                    Logger.LogError(exception);
                }
            }
        }

        /// <summary>
        /// Removes the highlight from every box, restoring the transparent border, regular weight
        /// and black text that Highlight changes.
        /// </summary>
        public void ResetTextHighlighting()
        {
            foreach (var insertImageBox in this)
            {
                try
                {
                    insertImageBox.Unhighlight();
                }
                catch (Exception exception)
                {
                    Logger.LogError(exception);
                }
            }
        }

        /// <summary>
        /// Iterates through each of the InsertImageBox items in the ImageBoxCollection class
        /// and performs a clear on the image box header
        /// </summary>
        public void ClearText()
        {
            foreach (var insertImageBox in this)
            {
                try
                {
                    // Only the header text is cleared here; the image stays, unlike Reset, which
                    // also drops the image and ImageText.
                    insertImageBox.ClearText();
                }
                catch (Exception exception)
                {
                    Logger.LogError(exception);
                }
            }
        }

        /// <summary>
        /// Iterates through each of the InsertImageBox items in the ImageBoxCollection class
        /// and performs the <see cref="InsertImageBox.DoEnabling"/> function.
        /// </summary>
        public void DoEnabling()
        {
            foreach (var insertImageBox in this)
            {
                try
                {
                    insertImageBox.DoEnabling();
                }
                catch (Exception exception)
                {
                    Logger.LogError(exception);
                }
            }
        }

        /// <summary>
        /// Iterates through each of the InsertImageBox items in the ImageBoxCollection class
        /// and makes the image box header read-only
        /// </summary>
        public void PreventEnabling()
        {
            foreach (var insertImageBox in this)
            {
                try
                {
                    // Sets every header read-only; DoEnabling reverses it. Boxes added later are
                    // not affected until this is called again.
                    insertImageBox.PreventEnabling();
                }
                catch (Exception exception)
                {
                    Logger.LogError(exception);
                }
            }
        }

        /// <summary>
        /// Given a textbox, this gets the index of this item in the
        /// image box collection
        /// </summary>
        /// <param name="textBox"></param>
        /// <returns></returns>
        public int GetIndexFromTextBox(TextBox textBox)
        {
            // Returns the first matching index only; if the same text box sits in two entries, the
            // later one is never found.
            try
            {
                for (var i = 0; i < Count; i++)
                {
                    // Equals is the static object.Equals, so a null textBox matches no header and
                    // the result is InvalidIndex.
                    if (Equals(this[i].ImageHeader, textBox))
                    {
                        return i;
                    }
                }

                return InvalidIndex;
            }
            catch (Exception exception)
            {
                Logger.LogError(exception);
                return InvalidIndex;
            }
        }

        /// <summary>
        /// Given a PictureBox reference, this method gets the index of the InsertImageBox
        /// that contains the PictureBox reference.
        /// </summary>
        /// <param name="picture">A Winforms PictureBox</param>
        /// <returns>-1 if no reference was found, otherwise an index that points to the index of the
        /// InsertImageBox instance.</returns>
        public int GetIndexFromImageSource(PictureBox picture)
        {
            try
            {
                for (var i = 0; i < Count; i++)
                {
                    // Compares references, so only the exact PictureBox instance hosted by a box
                    // matches, never an equal-looking copy.
                    if (this[i].ImageContainer == picture)
                    {
                        return i;
                    }
                }

                return InvalidIndex;
            }
            catch (Exception exception)
            {
                Logger.LogError(exception);
                // A failure during the search is reported the same way as "not found", so callers
                // cannot tell the two apart.
                return InvalidIndex;
            }
        }
    }
}
