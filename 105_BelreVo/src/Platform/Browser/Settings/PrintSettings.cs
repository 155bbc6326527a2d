/*
 * Holds the page orientation, size and margins requested through setter calls, and copies only the
 * ones that were set onto a print-options event. Each setter checks its input, stores the value
 * and raises a matching flag. On any error it logs the message and leaves both the value and the
 * flag as they were. ApplyPrintSettings reads those flags, so the placeholder values from
 * SetToDefaults are never written to the event. Equality and hashing cover the three values and
 * the three flags.
 */
using System;
using BelreVo.Interop.BrowserMp;
using BelreVo.Interop.BrowserMp.Ax;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Platform.Browser.Settings
{
    public class PrintSettings : BasePrintSettings, JavascriptRegistration.FunctionNotary
    {
        /// <summary>
        /// Each flag is set only by a successful setter and cleared by SetToDefaults.
        /// ApplyPrintSettings copies a value only when its flag is true.
        /// </summary>
        private bool orientationSpecified;
        private bool sizeSpecified;
        private bool marginsSpecified;

        #region Properties

        public PageOrientation Orientation { get; private set; }
        public PageSize Size { get; private set; }
        public PageMargins Margins { get; private set; }

        #endregion Properties

        #region Constructor

        public PrintSettings()
        {
            SetToDefaults();
        }

        #endregion Constructor

        #region Public Methods

        /// <summary>
        /// Size and Margins become null here, but they are read only while their flag is set, and
        /// SetToDefaults clears every flag.
        /// </summary>
        public override void SetToDefaults()
        {
            orientationSpecified = false;
            sizeSpecified = false;
            marginsSpecified = false;

            Orientation = PageOrientation.PORTRAIT;
            Size = null;
            Margins = null;
        }

        /// <summary>
        /// Matching ignores case and must use the enum member name, such as
        /// "PORTRAIT". A bad string is only logged and never thrown to the caller.
        /// </summary>
        public override void SetOrientation(string orientation)
        {
            try
            {
                if (String.IsNullOrEmpty(orientation))
                {
                    throw new ArgumentException("invalid orientation string");
                }

                // Parsing before assigning means a rejected string leaves the earlier Orientation
                // and its flag untouched.
                Orientation = (PageOrientation)Enum.Parse(typeof(PageOrientation), orientation, true);
                orientationSpecified = true;
            }
            catch (Exception ex)
            {
                Log.Error("error setting orientation: " + ex.Message);
            }
        }

        public override void SetSize(Object[] customSize)
        {
            try
            {
                // The array must have exactly two entries, read in order as length then width, so
                // {8.5, 11} gives length 8.5 and width 11.
                if (customSize == null || customSize.Length != 2)
                {
                    throw new ArgumentException("invalid custom size array");
                }

                Double length = ConvertToDouble(customSize[0]);
                Double width = ConvertToDouble(customSize[1]);

                if (length <= 0 || width <= 0)
                {
                    throw new ArgumentOutOfRangeException("length and/or width cannot be less than or equal to 0.  that's not physically possible!");
                }

                Size = new PageSize(length, width);
                sizeSpecified = true;
            }
            catch (Exception ex)
            {
                Log.Error("error setting custom size: " + ex.Message);
            }
        }

        public override void SetSize(string type)
        {
            try
            {
                if (String.IsNullOrEmpty(type))
                {
                    throw new ArgumentException("invalid type string");
                }

                // PageSize's constructor decides which type strings it accepts. If it throws, Size
                // and its flag keep their earlier values.
                Size = new PageSize(type);
                sizeSpecified = true;
            }
            catch (Exception ex)
            {
                Log.Error("error setting size: " + ex.Message);
            }
        }

        public override void SetMargins(Object[] margins)
        {
            try
            {
              // At least four entries are required. Every entry is converted and handed to
              // PageMargins, so an array longer than four arrives there whole.
              if (margins == null || margins.Length < 4)
                {
                    throw new ArgumentException("invalid margins array");
                }

                Double[] marginArray = new Double[margins.Length];
                for (int i = 0; i < margins.Length; i++)
                {
                    marginArray[i] = ConvertToDouble(margins[i]);
                }

                Margins = new PageMargins(marginArray);
                marginsSpecified = true;
            }
            catch (Exception ex)
            {
                Log.Error("error setting margins: " + ex.Message);
            }
        }

        /// <summary>
        /// The event is passed by reference. Any field whose flag is false keeps whatever value the
        /// event already held.
        /// </summary>
        public override void ApplyPrintSettings (ref _DBrowserEvents_PrintOptionsEvent printOptionsEvent)
        {
            if (orientationSpecified)
            {
                printOptionsEvent.orientation = Orientation;
            }

            if (sizeSpecified)
            {
                printOptionsEvent.type = Size.Type;
                // Length and width are copied only for CUSTOM pages. A named size sets just the
                // type.
                if (Size.Type == PageType.CUSTOM)
                {
                    printOptionsEvent.length = Size.Length;
                    printOptionsEvent.width = Size.Width;
                }
            }

            if (marginsSpecified)
            {
                printOptionsEvent.leftMargin = Margins.Left;
                printOptionsEvent.topMargin = Margins.Top;
                printOptionsEvent.rightMargin = Margins.Right;
                printOptionsEvent.bottomMargin = Margins.Bottom;
                printOptionsEvent.headerMargin = Margins.Header;
                printOptionsEvent.footerMargin = Margins.Footer;
            }
        }

        #endregion Public Methods

        #region Private Methods

        private Double ConvertToDouble(Object value)
        {
            if (value == null)
            {
                throw new ArgumentNullException();
            }

            return Convert.ToDouble(value);
        }

        #endregion Private Methods

        #region Equality

        /// <summary>
        /// The argument must not be null, because its members are read directly. Margins and Size
        /// go through the static Object.Equals, so two nulls count as equal, and otherwise the
        /// types' own Equals decides.
        /// </summary>
        public bool Equals(PrintSettings other)
        {
            return Orientation == other.Orientation &&
                Equals(Margins, other.Margins) &&
                Equals(Size, other.Size) &&
                orientationSpecified == other.orientationSpecified &&
                marginsSpecified == other.marginsSpecified && 
                sizeSpecified == other.sizeSpecified;
        }

        public override bool Equals(Object obj)
        {
            if (ReferenceEquals(this, obj))
            {
                return true;
            }

            // Any object that is not a PrintSettings, including null, compares unequal here.
            var printSettings = obj as PrintSettings;
            if (printSettings == null)
            {
                return false;
            }

            return Equals(printSettings);
        }

        /// <summary>
        /// Combines, with XOR, hashes of the same six members that Equals compares, counting a null
        /// Size or Margins as 0.
        /// </summary>
        public override int GetHashCode()
        {
            return (((Orientation.GetHashCode() ^ (Margins != null ? Margins.GetHashCode() : 0)) ^ (Size != null ? Size.GetHashCode() : 0)) ^ orientationSpecified.GetHashCode()) ^ marginsSpecified.GetHashCode() ^ sizeSpecified.GetHashCode();
        }

        #endregion Equality
    }
}
