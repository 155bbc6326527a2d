/*
 * Saves a window's position and size between sessions through registry calls on a dynamic product
 * object, and reapplies them when the window opens. TrackedPosition keeps Top, Left, Width and
 * Height as separate doubles, under keys built from the form name, and each property getter reads
 * the registry again. TrackedWindow restores the saved rectangle in InitTrackedWindow and
 * subscribes to Closed, whose handler saves the current rectangle and unsubscribes. The saved
 * rectangle is applied only if it passes a size and sign check and two of its corners lie on a
 * connected screen.
 */
using System;
using System.Linq;
using System.Windows;
using EvtaTra.Utilities.ExtensionMethods;

namespace EvtaTra.UIControls.VBCompatibleControls
{
    public class TrackedPosition
    {
        /// <summary>
        /// Member names become key suffixes through ToString, so renaming one stops stored values
        /// from being found.
        /// </summary>
        enum RegProperties
        {
            Top,
            Left,
            Height,
            Width,
        }

        private readonly dynamic _product;
        private readonly string _formName;
        private readonly string dmRegFolderName = System.IO.Path.Combine("Registry", "TrackedForm");

        /// <summary>
        /// Represents a wrapper around a Form, used to save/restore the
        /// Form's state using the registry.
        /// Using this class means that after actions like moving/resizing
        /// a window, you MUST call SaveFormState(). If you don't do this,
        /// the Form's state information won't be saved.
        /// </summary>
        /// <param name="formName">String that should be used as the Key in
        /// the registry where the state information is stored. Each Form should
        /// have a unique key</param>
        public TrackedPosition(dynamic product, string formName)
        {
            // A null product is only logged, so the object is still built; afterwards every read
            // returns -1 and every write is skipped.
            if (product == null)
            {
                Utilities.Logger.LogError("product is empty");
            }
            _product = product;
            _formName = formName;
        }

        private string BuildRegKeyName(RegProperties regKey)
        {
            // For example, formName "Main" with Top gives the key "Main_Top".
            return _formName + "_" + regKey.ToString();
        }

        private double GetRegDouble(RegProperties regKey)
        {
            if (_product == null)
            {
                Utilities.Logger.LogError("product is empty");
                return -1;
            }

            try
            {
                var val = (double)_product.DMProductGetRegKeyValueDbl(BuildRegKeyName(regKey), false, dmRegFolderName, DMUtilities.Win.HKEY_CURRENT_USER.ToInt32());
                // Stored negatives read back as 0, so -1 comes only from a null product or an
                // exception, and the Top >= 0 and Left >= 0 checks in IsSavedStateValid reject it.
                return val < 0 ? 0 : val;
            }
            catch (Exception e)
            {
                Utilities.Logger.LogError(e);
                return -1;
            }
        }

        private void SetRegDouble(RegProperties regKey, Double value)
        {
            if (_product == null)
            {
                Utilities.Logger.LogError("product is empty");
                return;
            }

            try
            {
                // Any exception from the dynamic call is logged and swallowed, so a failed write
                // leaves the previously stored value in place.
                _product.DMProductSetRegKeyValue(BuildRegKeyName(regKey), value, false, dmRegFolderName, DMUtilities.Win.HKEY_CURRENT_USER.ToInt32());
            }
            catch (Exception e)
            {
                Utilities.Logger.LogError(e);
            }
        }


        /// <summary>
        /// No value is cached, so a single restore reads each registry value several times.
        /// </summary>
        public double Top
        {
            get
            {
                return GetRegDouble(RegProperties.Top);
            }

            set
            {
                SetRegDouble(RegProperties.Top, value);
            }
        }

        public double Left
        {
            get
            {
                return GetRegDouble(RegProperties.Left);
            }
            set
            {
                SetRegDouble(RegProperties.Left, value);
            }
        }

        public double Width
        {
            get
            {
                return GetRegDouble(RegProperties.Width);
            }
            set
            {
                SetRegDouble(RegProperties.Width, value);
            }
        }

        public double Height
        {
            get
            {
                return GetRegDouble(RegProperties.Height);
            }
            set
            {
                SetRegDouble(RegProperties.Height, value);
            }
        }

        private bool IsVisible(System.Drawing.Point point)
        {
            // A point counts as visible if it lies inside the bounds of at least one screen.
            return System.Windows.Forms.Screen.AllScreens.Any(screen => screen.Bounds.Contains(point));
        }

        private bool IsSavedStateValid()
        {
            // A width or height within 1e-8 of zero counts as nothing saved, so the window keeps
            // its default placement.
            return !Width.IsAlmostEqual(0, 0.00000001) &&
                   !Height.IsAlmostEqual(0, 0.00000001) &&
                   Top >= 0 &&
                   Left >= 0;
        }

        private bool IsRectVisible(AxisUnit axisUnit)
        {
            // Only two opposite corners are tested; with Left 100, Top 50, Width 800, Height 600
            // these are (100,50) and (900,650) before conversion to pixels.
            return IsVisible(PositionInPixels(Left, Top, axisUnit)) &&
                IsVisible(PositionInPixels(Left + Width, Top + Height, axisUnit));
        }

        private System.Drawing.Point PositionInPixels(double xVal, double yVal, AxisUnit axisUnit)
        {
            // Screen bounds are in pixels, so logical-unit values are converted first.
            if (axisUnit == AxisUnit.LogicalUnit)
            {
                return new System.Drawing.Point(Convert.ToInt32(TypeExtensions.LogicalUnitToPixelsX(xVal)), Convert.ToInt32(TypeExtensions.LogicalUnitToPixelsX(yVal)));
            }
            // Any other unit is taken as pixels and only rounded by Convert.ToInt32.
            return new System.Drawing.Point(Convert.ToInt32(xVal), Convert.ToInt32(yVal));
        }

        /// <summary>
        /// Call this at the start of a Form_Load handler. If state information
        /// has been saved in the Registry, will restore the position and
        /// size of the Form to this state.
        /// </summary>
        public void RestoreFormState(ITrackable trackable)
        {
            try
            {
                // Short-circuit evaluation skips the visibility test when the saved values are
                // invalid.
                if (IsSavedStateValid() && IsRectVisible(trackable.AxisUnitInUse()))
                {
                    trackable.SetDisplayRect(new System.Windows.Rect(Left, Top, Width, Height));
                }

            }
            catch (Exception e)
            {
                Utilities.Logger.LogError(e);
            }
        }

        /// <summary>
        /// Call this before closing the form. Will save the current position and
        /// size of the Form in the registry, so that it can be restored later.
        /// </summary>
        public void SaveFormState(ITrackable trackable)
        {
            try
            {
                // Each assignment below writes one registry value immediately, and a failed write
                // does not stop the rest.
                var displayRect = trackable.GetDisplayRect();
                Left = displayRect.Left;
                Width = displayRect.Width;
                Top = displayRect.Top;
                Height = displayRect.Height;
            }
            catch (Exception e)
            {
                Utilities.Logger.LogError(e);
            }
        }
    }

    public class TrackedWindow : SdiOfficeWindow, ITrackable
    {
        private TrackedPosition _trackedPos;

        public void InitTrackedWindow(TrackedPosition trackedPos)
        {
            if (trackedPos == null)
            {
                return;
            }
            _trackedPos = trackedPos;
            // The restore runs at once, so the saved rectangle replaces whatever position the
            // window had at this point.
            _trackedPos.RestoreFormState(this);
            Closed += TrackedForm_Closed;
        }

        private void TrackedForm_Closed(object sender, System.EventArgs e)
        {
            if (_trackedPos == null)
            {
                return;
            }
            try
            {
                _trackedPos.SaveFormState(this);
                // The handler removes itself after saving so it runs only once per subscription.
                Closed -= TrackedForm_Closed;
            }
            catch (Exception ex)
            {
                Utilities.Logger.LogError(ex);
            }
        }

        public Rect GetDisplayRect() => new Rect(Left, Top, Width, Height);

        public void SetDisplayRect(Rect rect)
        {
            // Manual startup location is set so that the window uses the Top and Left values
            // assigned below.
            WindowStartupLocation = WindowStartupLocation.Manual;
            Top = rect.Top;
            Left = rect.Left;
            Height = rect.Height;
            Width = rect.Width;
        }

        /// <summary>
        /// WPF Left, Top, Width and Height are logical units, so the restore converts them to
        /// pixels before the screen test.
        /// </summary>
        public AxisUnit AxisUnitInUse() => AxisUnit.LogicalUnit;
    }
}
