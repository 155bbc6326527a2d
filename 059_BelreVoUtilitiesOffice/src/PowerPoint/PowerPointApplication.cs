/*
 * Wraps a PowerPoint interop Application behind the OfficeApplication base and answers questions
 * about its active presentation, window, selection, view and slide-show state. It also opens or
 * adds presentations, selects all slides and saves. Most members call CheckContext before touching
 * the COM object and send failures to HandleError with a fallback value such as null, false, -1 or
 * an empty list; others swallow exceptions silently. SelectAllSlides reads TopSlide, gathers every
 * slide index, then hands both to SelectSlidesWithSpecifiedSlideAsActive, which reorders the list
 * and selects the range.
 */
namespace BelreVo.Utilities.Office.PowerPoint
{
   using System;
   using System.Collections.Generic;
   using System.Diagnostics;
   using Atlas;
   using Microsoft.Office.Core;
   using Microsoft.Office.Interop.PowerPoint;
   using CompatibilityOptimizer;

   public class PowerPointApplication : OfficeApplication
   {
      /// <summary>
      /// The runtime runs a static constructor once, before the type is first used. Catching and
      /// logging here keeps a failed compatibility update from becoming a
      /// TypeInitializationException that would make the whole class unusable.
      /// </summary>
      static PowerPointApplication()
      {
         try
         {
            OptimizeForCompatibilityUpdater.ForPowerPoint().Update();
         }
         catch (Exception exception)
         {
            OfficeLogger.Error(exception);
         }
      }

      public PowerPointApplication(Application app) : base(app)
      {
      }

      /// <summary>
      /// Uses an "as" cast, so this is null whenever the base OfficeApp is not an interop
      /// Application.
      /// </summary>
      protected Application PPTApp
      {
         get
         {
            return OfficeApp as Application;
         }
      }

      public override OfficeAppInfo GetOfficeAppInfo()
      {
         try
         {
            this.CheckContext();

            string id;
            // Only the exact version string "12.0" selects the first id; every other version,
            // including "14.0", gets the second.
            if (this.PPTApp.Version == "12.0")
            {
               id = "PP12FrameClass";
            }
            else
            {
               id = "PPTFrameClass";
            }

            return new OfficeAppInfo(this.PPTApp.Name, this.PPTApp.Version, id);
         }
         catch (Exception e)
         {
            this.HandleError(e);
            return null;
         }
      }

      [DebuggerStepThrough]
      public override bool AppIsValid()
      {
         // If reading OfficeApp throws, the catch turns that into false rather than an error.
         try
         {
            return (this.OfficeApp != null && (this.OfficeApp is Application));
         }
         catch
         {
            return false;
         }
      }

      public override bool IsSingleDocumentInterface
      {
         get
         {
            return true;
         }
      }

      public override bool DisplayFullScreen
      {
         get
         {
            try
            {
               this.CheckContext();

               // True only when a slide-show window belongs to the active presentation, so a show
               // running for a different presentation does not count; with no show windows the
               // loop is skipped and the result is false.
               foreach (SlideShowWindow slideShowWindow in this.PPTApp.SlideShowWindows)
               {
                  if (this.PPTApp.ActivePresentation.Equals(slideShowWindow.Presentation))
                  {
                     return true;
                  }
               }

               return false;
            }
            catch (Exception e)
            {
               this.HandleError(e);
               return false;
            }
         }
      }

      private bool IsMouseDown
      {
         get
         {
            // Virtual keys 1 and 2 are the left and right mouse buttons; the 0x8000 bit of
            // GetAsyncKeyState is set while the button is held.
            bool left = (WinApi.GetAsyncKeyState(1) & 0x8000) > 0;
            bool right = (WinApi.GetAsyncKeyState(2) & 0x8000) > 0;

            return left || right;
         }
      }

      /// <summary>
      /// Reads a setting and writes the same value back, which leaves PowerPoint unchanged but
      /// forces a property call into it; there is no catch, so any exception reaches the caller.
      /// </summary>
      [DebuggerStepThrough]
      protected override void DummyOpCheckBusy()
      {
         if (this.PPTApp != null)
         {
            MsoTriState tristate;
            PpAlertLevel alertLevel;
            switch (this.PPTApp.Version)
            {
               // Versions "12.0" and "14.0" round-trip DefaultWebOptions.UpdateLinksOnSave and
               // return; every other version falls through to round-trip DisplayAlerts instead.
               case "12.0":
               case "14.0":
                  DefaultWebOptions options = this.PPTApp.DefaultWebOptions;
                  tristate = options.UpdateLinksOnSave;
                  options.UpdateLinksOnSave = tristate;
                  return;
            }

            alertLevel = this.PPTApp.DisplayAlerts;
            this.PPTApp.DisplayAlerts = alertLevel;
         }
      }

      public override IntPtr Hwnd
      {
         get
         {
            try
            {
               this.CheckContext();

               // PowerPoint reports the window handle as an integer, which is wrapped in an
               // IntPtr; on failure the result is IntPtr.Zero.
               return new IntPtr(this.PPTApp.HWND);
            }
            catch (Exception e)
            {
               this.HandleError(e);
               return IntPtr.Zero;
            }
         }
      }

      public bool HasActivePresentation
      {
         [DebuggerStepThrough]
         get
         {
            try
            {
               this.CheckContext();

               // The value is read only to see whether the read throws; any exception means false
               // and is not passed to HandleError.
               Presentation unused = this.PPTApp.ActivePresentation;
               return true;
            }
            catch (Exception)
            {
               return false;
            }
         }
      }

      public Presentation ActivePresentation
      {
         get
         {
            try
            {
               this.CheckContext();

               return this.PPTApp.ActivePresentation;
            }
            catch (Exception e)
            {
               this.HandleError(e);
               return null;
            }
         }
      }

      public IList<Presentation> GetOpenPresentations
      {
         get
         {
            try
            {
               this.CheckContext();

               var presentations = new List<Presentation>();
               // A null or empty collection yields a new empty list, and each call copies the
               // references into a fresh List, so callers can modify the result without affecting
               // PowerPoint.
               if (this.PPTApp.Presentations == null || this.PPTApp.Presentations.Count == 0)
               {
                  return presentations;
               }

               foreach (Presentation p in this.PPTApp.Presentations)
               {
                  presentations.Add(p);
               }

               return presentations;
            }
            catch (Exception e)
            {
               this.HandleError(e);
               return new List<Presentation>();
            }
         }
      }

      /// <summary>
      ///  Gets a value indicating whether there is an active slide.
      /// </summary>
      public bool HasActiveSlide
      {
         get
         {
            try
            {
               this.CheckContext();

               // Throws when there is no active window or the selection has no slide range; that
               // failure is reported through HandleError and gives false.
               return this.PPTApp.ActiveWindow.Selection.SlideRange.Count > 0;
            }
            catch (Exception e)
            {
               this.HandleError(e);
               return false;
            }
         }
      }

      public bool HasActiveWindow
      {
         [DebuggerStepThrough]
         get
         {
            try
            {
               this.CheckContext();

               // Exceptions, including a failed CheckContext, give false silently rather than
               // going to HandleError.
               return this.PPTApp.ActiveWindow != null;
            }
            catch (Exception)
            {
               return false;
            }
         }
      }

      public DocumentWindow ActiveWindow
      {
         get
         {
            try
            {
               this.CheckContext();

               return this.PPTApp.ActiveWindow;
            }
            catch (Exception e)
            {
               this.HandleError(e);
               return null;
            }
         }
      }

      public bool InSlideShowMode
      {
         get
         {
            try
            {
               this.CheckContext();
               // Counts slide-show windows of any presentation, unlike DisplayFullScreen, which
               // only counts the active presentation.
               return this.PPTApp.SlideShowWindows.Count > 0;
            }
            catch (Exception)
            {
               return false;
            }
         }
      }

      public Selection TryGetActiveSelection
      {
         get
         {
            try
            {
               // Both checks call CheckContext themselves, so slide-show mode or a missing window
               // returns null before the context check below.
               if (this.InSlideShowMode || !this.HasActiveWindow)
               {
                  return null;
               }

               this.CheckContext();

               return this.PPTApp.ActiveWindow.Selection;
            }
            catch (Exception)
            {
               return null;
            }
         }
      }

      public bool IsInStandardView
      {
         get
         {
            try
            {
               // ActiveWindow returns null after an error, and the resulting
               // NullReferenceException lands in the catch as false. With at least three panes,
               // standard view is recognised by any pane showing outline or thumbnails.
               if (this.ActiveWindow.Panes.Count < 3)
               {
                  return false;
               }

               foreach (Pane pane in this.ActiveWindow.Panes)
               {
                  if (pane.ViewType == PpViewType.ppViewOutline || pane.ViewType == PpViewType.ppViewThumbnails)
                  {
                     return true;
                  }
               }

               return false;
            }
            catch (Exception)
            {
               return false;
            }
         }
      }

      /// <summary>
      /// Removes every " [...]" segment by removing the first one and recursing on the result. For
      /// "Deck [Compatibility Mode].pptx" the open index is 4 and the close index is 20 + 4 = 24,
      /// giving "Deck" + ".pptx" = "Deck.pptx", which has no further " [" and is returned.
      /// </summary>
      private string TrimModifierFromTitle(string title)
      {
         try
         {
            int indexOpenBracket = title.IndexOf(" [");
            if (indexOpenBracket < 0)
            {
               return title;
            }

            int indexCloseBracket = title.Substring(indexOpenBracket).IndexOf(']') + indexOpenBracket;

            // A segment that starts at index 0, or that has no ']' after it, leaves the title
            // unchanged. When ']' is missing, IndexOf gives -1, so the close index becomes the
            // open index minus one.
            if (indexOpenBracket > 0 && indexCloseBracket > indexOpenBracket)
            {
               string titlePart1 = title.Substring(0, indexOpenBracket);
               // The offset simplifies to indexCloseBracket + 1, the first character after ']'.
               string titlePart2 = title.Substring(indexOpenBracket + indexCloseBracket - indexOpenBracket + 1);
               string fullTitle = titlePart1 + titlePart2;
               return this.TrimModifierFromTitle(fullTitle);
            }

            return title;
         }
         catch (Exception)
         {
            return title;
         }
      }

      public bool IsEmbeddedPresentationSelected
      {
         get
         {
            try
            {
               //check for what is selected within a PowerPoint Document                  
               try
               {
                  // Counts as embedded when exactly one shape is selected and it is an embedded
                  // OLE object whose ProgID differs from the one excluded string; any exception
                  // here is ignored and the title comparison below decides.
                  if (this.ActiveWindow.Selection.ShapeRange != null
                      && this.ActiveWindow.Selection.ShapeRange.Count == 1
                      && this.ActiveWindow.Selection.ShapeRange[1].Type == MsoShapeType.msoEmbeddedOLEObject
                      && this.ActiveWindow.Selection.ShapeRange[1].OLEFormat.ProgID != "FDSCCHART.FDSChartCtrl.1")
                  {
                     return true;
                  }
               }
               catch (Exception) { }

               // The results are discarded; these calls only matter because an inaccessible parent
               // throws and ends in the outer catch with false.
               this.ActiveWindow.Parent.GetType().ToString();
               this.ActivePresentation.Parent.ToString();

               // check if we are within an active embedded document, note titles can be sorta the same so we need to 
               // trim off the text in the "[]" hopefully if you have multiple open word/pp/ex documents
               var parent = this.ActiveWindow.Parent;
               var grandParent = parent.Parent;
               var greatGrandParent = grandParent.Parent;
               string name = parent.Name;
               string caption = greatGrandParent.Caption;

               // Compares the window parent's Name with the great-grandparent's Caption after both
               // have had their bracket segments trimmed; any difference is taken to mean an
               // embedded presentation.
               return TrimModifierFromTitle(name) != TrimModifierFromTitle(caption);
            }
            catch (Exception) { }

            return false;
         }
      }

      public bool IsInSlideSorterView()
      {
         try
         {
            // Slide sorter view is recognised only when the window has exactly one pane and that
            // pane is a slide sorter.
            if (this.ActiveWindow.Panes.Count != 1)
            {
               return false;
            }

            return this.ActiveWindow.Panes[1].ViewType == PpViewType.ppViewSlideSorter;
         }
         catch (Exception)
         {
            return false;
         }
      }

      /// <summary>
      /// Determines whether the active view is within PowerPoint's Slide view and has a non-empty selection.
      /// </summary>
      /// <returns>True if within Slide view and a slide is selected, otherwise false.</returns>
      public bool IsInNonEmptySlideView()
      {
         try
         {
            // The slide check uses index 1, so any selection containing at least one slide is
            // enough.
            return this.ActiveWindow.ActivePane.ViewType == PpViewType.ppViewSlide && this.TryGetSlideInSelection(1) != null;
         }
         catch (Exception)
         {
            return false;
         }
      }

      /// <summary>
      /// Tells us if we are in Outline view
      /// </summary>
      /// <returns>True if PPT is in outline view</returns>
      public bool IsOutlineViewActive()
      {
         try
         {
            // Pane indexes are one-based; the first pane must both show outline and be the active
            // pane.
            return this.ActiveWindow.Panes[1].ViewType == PpViewType.ppViewOutline &&
             this.ActiveWindow.Panes[1].Active == MsoTriState.msoTrue;
         }
         catch (Exception)
         { 
            return false;
         }
      }

      /// <summary>
      /// this will check if we have a slide of a particular slide index within a selected slide collection
      /// </summary>
      /// <param name="index">index to check for (one based)</param>
      /// <returns>Slide if so, null otherwise</returns>
      public Slide TryGetSlideInSelection(int index)
      {
         try
         {
            // A null selection, as in slide-show mode, or an index outside the slide range throws,
            // and the catch turns that into null.
            return this.TryGetActiveSelection.SlideRange[index];
         }
         catch (Exception)
         {
            return null;
         }
      }

      /// <summary>
      /// Opens a PowerPoint Presentation.
      /// </summary>
      /// <param name="fileName">The filename.</param>
      /// <param name="readOnly">To set read-only mode.</param>
      /// <param name="untitled">Specifies whether the presentation is opened untitled.</param>
      /// <param name="withWindow">Specifies whether the presentation will be opened in a window.</param>
      /// <returns>The PowerPoint Presentation</returns>
      public Presentation OpenPresentation(string fileName, MsoTriState readOnly, MsoTriState untitled, MsoTriState withWindow)
      {
         this.CheckContext();
         // Unlike the query members, this has no catch, so CheckContext or Open failures reach the
         // caller; AddPresentation below behaves the same way.
         return this.PPTApp.Presentations.Open(fileName, readOnly, untitled, withWindow);
      }

      /// <summary>
      ///  Adds a new (empty) presentation to the PowerPoint application.
      /// </summary>
      /// <param name="withWindow">Specifies whether the presentation will be opened in a window.</param>
      /// <returns>The PowerPoint Presentation</returns>
      public Presentation AddPresentation(MsoTriState withWindow)
      {
         this.CheckContext();

         return this.PPTApp.Presentations.Add(withWindow);
      }

      public static string TryGetShapeId(Shape shape)
      {
         try
         {
            return shape.Id.ToString();
         }
         catch (Exception)
         {
            // Failures give an empty string instead of an exception, so callers cannot tell a
            // failure from an empty id.
            return "";
         }
      }

      public static string TryGetTextFromShape(Shape shape)
      {
         try
         {
            // Shapes without a text frame give an empty string, the same value returned on
            // failure.
            if (shape.HasTextFrame != MsoTriState.msoTrue)
            {
               return "";
            }

            return shape.TextFrame.TextRange.Text;
         }
         catch (Exception)
         {
            return "";
         }
      }

      public void SelectSlidesWithSpecifiedSlideAsActive(int activeSlideIndex, List<int> slideList)
      {
         // The count is captured before Remove, so the outline branch can put the active index
         // back at the end. A -1 index or a list of zero or one entries selects nothing.
         int slideCount = slideList.Count;

         if (activeSlideIndex == -1 || slideCount <= 1)
         {
            return;
         }

         // Mutates the caller's list. For [1,2,3,4] with active slide 2, outline view gives
         // [1,3,4,2] and other views give [2,1,3,4]. These are the positions TopSlide reads back:
         // the last item in outline, the first in thumbnails.
         slideList.Remove(activeSlideIndex);

         if (this.PPTApp.ActiveWindow.Panes[1].ViewType == PpViewType.ppViewOutline)
         {
            slideList.Insert(slideCount - 1, activeSlideIndex);
         }
         else
         {
            slideList.Insert(0, activeSlideIndex);
         }

         // There is no CheckContext or catch here, so COM errors propagate to the caller.
         this.PPTApp.ActivePresentation.Slides.Range(slideList.ToArray()).Select();
      }

      /// <summary>
      /// We will try to get the slide from a listing of the slides
      /// </summary>
      public int TopSlide
      {
         get
         {
            try
            {
               this.CheckContext();

               // Outline view reports the last slide in the selection and thumbnails view the
               // first; any other view, or an error routed to HandleError, gives -1.
               if (this.PPTApp.ActiveWindow.Panes[1].ViewType == PpViewType.ppViewOutline)
               {
                  int cnt = this.PPTApp.ActiveWindow.Selection.SlideRange.Count;
                  return this.PPTApp.ActiveWindow.Selection.SlideRange[cnt].SlideIndex;
               }

               if (this.PPTApp.ActiveWindow.Panes[1].ViewType == PpViewType.ppViewThumbnails)
               {
                  return this.PPTApp.ActiveWindow.Selection.SlideRange[1].SlideIndex;
               }

               return -1;
            }
            catch (Exception e)
            {
               this.HandleError(e);
               return -1;
            }
         }
      }

      public void SelectAllSlides()
      {
         try
         {
            if (this.InSlideShowMode)
            {
               return;
            }

            this.CheckContext();

            // A -1 here means the view was neither outline nor thumbnails, or TopSlide failed, so
            // nothing is selected.
            int topSlide = this.TopSlide;
            if (topSlide == -1)
            {
               return;
            }

            // Activates the first pane, the same pane whose view type TopSlide and
            // SelectSlidesWithSpecifiedSlideAsActive examine, before the selection is built.
            this.PPTApp.ActiveWindow.Panes[1].Activate();

            var newSelection = new List<int>();
            // Collects the SlideIndex of every slide the Range call returns, so the final
            // selection contains those slides with the top slide repositioned.
            foreach (Slide slide in this.PPTApp.ActivePresentation.Slides.Range(null))
            {
               newSelection.Add(slide.SlideIndex);
            }

            this.SelectSlidesWithSpecifiedSlideAsActive(topSlide, newSelection);
         }
         catch (Exception e)
         {
            this.HandleError(e);
         }
      }

      public override void Save()
      {
         try
         {
            this.CheckContext();

            // Looks up the command-bar control with id 3, which the message below names as Save. A
            // missing control throws into this method's own catch and goes to HandleError; a
            // disabled control is skipped without any error.
            CommandBarControl saveControl = this.PPTApp.CommandBars.FindControl(Type.Missing, 3, Type.Missing, Type.Missing);

            if (saveControl == null)
            {
               throw new NullReferenceException("Unable to locate PowerPoint's Save control.");
            }

            if (saveControl.Enabled)
            {
               saveControl.Execute();
            }
         }
         catch (Exception e)
         {
            this.HandleError(e);
         }
      }
   }
}
