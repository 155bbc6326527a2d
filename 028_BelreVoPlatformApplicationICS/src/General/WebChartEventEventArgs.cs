/*
 * Event-argument classes that carry the data of chart interface events, such as series,
 * annotation, slider and reference line drops, picks, right clicks, user menu choices, title
 * edits, axis moves and key presses, to their handlers. Each class assigns its values only in its
 * constructor and exposes them through properties with private setters. Most values stay as the
 * strings the caller passed; some constructors replace null with an empty string, others state
 * non-null preconditions with Code Contracts, and FormatterEventArgs and KeyUpEventArgs turn raw
 * strings into typed values.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Text;

namespace BelreVo.Platform.Application.ICS.General
{

    #region Series Drag

    /// <summary>
    /// Carries the dropped series name and its date and value as unparsed strings; nothing is
    /// checked, so any of them may be null.
    /// </summary>
    public class SeriesDropEventArgs : EventArgs
    {
        #region Public Properties

        /// <summary>
        /// Plot Name
        /// </summary>
        public string SeriesName { get; private set; }

        /// <summary>
        /// Date
        /// </summary>
        public string DateData { get; private set; }

        /// <summary>
        /// Value
        /// </summary>
        public string ValueData { get; private set; }

        public string PinnedSeries { get; private set; }
        #endregion

        public SeriesDropEventArgs( string sSeriesName, string sDate, string sValue, string pinnedSeries )
        {
            SeriesName = sSeriesName;
            DateData = sDate;
            ValueData = sValue;
            PinnedSeries = pinnedSeries;
        }
    }
    #endregion

    #region TextFormatter Open and Close

    public class FormatterEventArgs : EventArgs
    {
        public FormatterAction FormatAction { get; private set; }
        /// <summary>
        /// Maps the event name to an action by exact, case-sensitive match; any other name, or
        /// null, leaves FormatAction at its default of Opened. For example "FormatterClosed" gives
        /// Closed, but "formatterclosed" gives Opened.
        /// </summary>
        public FormatterEventArgs( string eventName )
        {
            switch (eventName)
            {
                case "FormatterApply":
                    this.FormatAction = FormatterAction.Applied;
                    break;
                case "FormatterOpened":
                    this.FormatAction = FormatterAction.Opened;
                    break;
                case "FormatterClosed":
                    this.FormatAction = FormatterAction.Closed;
                    break;
            }
        }

        /// <summary>
        /// Opened is the first member and so the default value, which unrecognized event names also
        /// produce.
        /// </summary>
        public enum FormatterAction
        {
            Opened,
            Closed,
            Applied
        }
    }
    #endregion

    #region CancelMode

    public class CancelModeEventArgs : EventArgs
    {
        public string CancelType { get; private set; }
        /// <summary>
        /// Null is replaced by an empty string so handlers can compare CancelType without a null
        /// check.
        /// </summary>
        public CancelModeEventArgs( string cancelType )
        {
            CancelType = cancelType ?? string.Empty;
        }
    }
    #endregion


    #region Right click a plot

    public class RButtonDownEventArgs : EventArgs
    {
        #region Public Properties

        /// <summary>
        /// Plot Name
        /// </summary>
        public string Plot { get; private set; }

        /// <summary>
        /// Series Name
        /// </summary>
        public string Series { get; private set; }

        #endregion

        /// <summary>
        /// Plot and series are stored as given, including null.
        /// </summary>
        public RButtonDownEventArgs( string sPlot, string sSeries )
        {
            Plot = sPlot;
            Series = sSeries;
        }
    }
    #endregion

    #region Reference Line Drag

    public class ReferenceLineDropEventArgs : EventArgs
    {
        public string Value { get; private set; }
        public string SeriesName { get; private set; }

        public ReferenceLineDropEventArgs( string seriesName, string value )
        {
            // The Code Contracts preconditions state that neither series name nor value may be
            // null; the value stays an unparsed string.
            Contract.Requires( seriesName != null );
            Contract.Requires( value != null );

            this.SeriesName = seriesName;
            this.Value = value;
        }
    }
    #endregion

    #region Slider Drag

    public class SliderDropEventArgs : EventArgs
    {
        public string SliderName { get; private set; }
        public string WorldValue { get; private set; }

        public SliderDropEventArgs( string sliderName, string worldVal )
        {
            // Both arguments are required to be non-null; the world value is kept as a string and
            // left to the handler to parse.
            Contract.Requires( sliderName != null );
            Contract.Requires( worldVal != null );

            this.SliderName = sliderName;
            this.WorldValue = worldVal;

        }
    }
    #endregion

    #region Slider Picked

    public class SliderPickEventArgs : EventArgs
    {
        public string SliderName { get; private set; }

        public SliderPickEventArgs( string sliderName )
        {
            // The slider name is required to be non-null.
            Contract.Requires( sliderName != null );

            this.SliderName = sliderName;
        }
    }
    #endregion

    #region Annotation Drag

    public class AnnotationDropEventArgs : EventArgs
    {
        #region Public Properties

        public string SeriesName { get; private set; }

        public string XValue { get; private set; }

        public string YValue { get; private set; }

        #endregion

        public AnnotationDropEventArgs( string seriesName, string x, string y )
        {
            // Nulls become empty strings, so the three properties are never null but may be empty;
            // the coordinates stay strings.
            SeriesName = seriesName ?? string.Empty;
            XValue = x ?? string.Empty;
            YValue = y ?? string.Empty;
        }
    }

    #endregion

    #region Annotation Text Changed

    public class AnnotationTextChangedEventArgs : EventArgs
    {

        public string SeriesName { get; private set; }

        public string Text { get; private set; }


        public AnnotationTextChangedEventArgs( string seriesName, string text )
        {
            // Same null-to-empty rule as the annotation drop arguments, so SeriesName and Text are
            // never null.
            SeriesName = seriesName ?? string.Empty;
            Text = text ?? string.Empty;
        }
    }

    #endregion

    #region Title Text Changed

    public class TitleTextChangedEventArgs : EventArgs
    {

        public string PlotName { get; private set; }

        public string Attribute { get; private set; }

        public string Text { get; private set; }


        public TitleTextChangedEventArgs( string plotName, string attribute, string text )
        {
            // Each of the three strings falls back to empty when null.
            PlotName = plotName ?? string.Empty;
            Attribute = attribute ?? string.Empty;
            Text = text ?? string.Empty;
        }
    }

    #endregion

    #region User Menu Events

    public class UserMenuEventArgs : EventArgs
    {
        #region Public Properties

        /// <summary>
        /// Numeric id of the chosen menu item; the other values stay strings.
        /// </summary>
        public Int32 MenuID { get; private set; }

        public String Series { get; private set; }
        public String Plot { get; private set; }
        public String PickedObjToolTip { get; private set; }

        /// <summary>
        ///  These are the parameters that are given when someone chooses an item from a user menu
        /// </summary>
        public String[] EventArrs { get; private set; }
        #endregion

        #region Constructors

        /// <summary>
        /// The constructor takes plot before series, opposite to the property order, and stores the
        /// parameter array by reference, so later changes to the caller's array show through
        /// EventArrs; a null array is kept as null.
        /// </summary>
        public UserMenuEventArgs( String sPlotName, String sSeriesName, Int32 iMenuId, String sPickedObjTooltip, String[] saEventArrs )
        {
            MenuID = iMenuId;
            Plot = sPlotName;
            EventArrs = saEventArrs;
            PickedObjToolTip = sPickedObjTooltip;
            Series = sSeriesName;
        }

        #endregion
    }
    #endregion

    #region Pick Point

    public class PickPointEventArgs : EventArgs
    {
        #region Public Properties

        public string PlotName { get; private set; }

        public double XCoord { get; private set; }

        public double YCoord { get; private set; }

        public String YAxisNum { get; private set; }

        #endregion

        public PickPointEventArgs( string plotName, double dX, double dY, string yAxisNum )
        {
            // Unlike most of these classes, the coordinates arrive already as doubles while the
            // axis number remains a string; plot name and axis number are required non-null.
            Contract.Requires( plotName != null );
            Contract.Requires( yAxisNum != null );

            this.PlotName = plotName;
            this.XCoord = dX;
            this.YCoord = dY;
            this.YAxisNum = yAxisNum;
        }
    }
    #endregion

    #region Trend Event
    public class TrendEventArgs : EventArgs
    {
        #region Public Properties

        public string PlotName { get; private set; }

        public string Data { get; private set; }

        public string SeriesName { get; private set; }

        public string YAxisNum { get; private set; }

        #endregion

        public TrendEventArgs( string plotName, string data, string seriesName, string yAxisNum )
        {
            // All four strings are required to be non-null; Data is passed on unparsed.
            Contract.Requires( plotName != null );
            Contract.Requires( data != null );
            Contract.Requires( seriesName != null );
            Contract.Requires( yAxisNum != null );
            PlotName = plotName;
            Data = data;
            SeriesName = seriesName;
            YAxisNum = yAxisNum;
        }
    }


    #endregion

    #region Pick Event

    public class PickEventArgs : EventArgs
    {
        #region Public Properties

        /// <summary>
        /// Data associated with this pick event
        /// </summary>
        public IList<String> Data { get; private set; }

        /// <summary>
        /// The series that was clicked on
        /// </summary>
        public String Series { get; private set; }

        /// <summary>
        /// The plot that was clicked on
        /// </summary>
        public String Plot { get; private set; }

        #endregion

        public PickEventArgs( IList<String> data, String plot, String series )
        {
            // The list is stored by reference, not copied, and the constructor takes plot before
            // series.
            Contract.Requires( data != null );
            Contract.Requires( plot != null );
            Contract.Requires( series != null );

            this.Data = data;
            this.Series = series;
            this.Plot = plot;
        }
    }
    #endregion

    #region Axis Changed    
    /// <summary>
    /// Used when a series is moved to another axis
    /// </summary>
    public class AxisChangedEventArgs : EventArgs //respond to AxisChanged event 
    {
        /// <summary>
        /// Series Name
        /// </summary>
        public String Series { get; private set; }

        /// <summary>
        /// The old axis it was on
        /// </summary>
        public String OldAxis { get; private set; }

        /// <summary>
        /// The new axis it was moved to
        /// </summary>
        public String NewAxis { get; private set; }

        public AxisChangedEventArgs( String series, String oldAxis, String newAxis )
        {
            // The axis identifiers stay strings; all three values are required to be non-null.
            Contract.Requires( series != null );
            Contract.Requires( oldAxis != null );
            Contract.Requires( newAxis != null );

            this.Series = series;
            this.OldAxis = oldAxis;
            this.NewAxis = newAxis;
        }
    }
    #endregion

    #region Key Up
    /// <summary>
    /// Event args for when a key is pressed
    /// </summary>
    public class KeyUpEventArgs : EventArgs
    {
        /// <summary>
        /// The key that was hit
        /// </summary>
        public int CharHit { get; private set; }

        /// <summary>
        /// Stores the key code as given; FromChartString builds one from a string.
        /// </summary>
        public KeyUpEventArgs( int cCharHit )
        {
            this.CharHit = cCharHit;
        }

        /// <summary>
        /// Takes the first byte of the string's UTF-16 little-endian encoding, which is the low
        /// byte of the first character. For "A" (U+0041) the bytes are 0x41, 0x00, so CharHit is
        /// 65; for U+0100 the first byte is 0x00, giving 0. Null or empty input throws
        /// ArgumentException.
        /// </summary>
        public static KeyUpEventArgs FromChartString( string str )
        {
            // Checked first because First() on the empty byte array of an empty string would
            // otherwise throw InvalidOperationException.
            if (string.IsNullOrEmpty( str ))
            {
                throw new ArgumentException( "str" );
            }

            return new KeyUpEventArgs( System.Text.Encoding.Unicode.GetBytes( str ).First() );
        }
    }
    #endregion
}
