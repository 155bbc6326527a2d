/*
 * Holds the company report options: identifiers, formula columns and period rows, plus a Settings
 * object whose setters raise change notifications for the dialog's handlers. periodFrom and
 * periodTo snap input to the current period type, keep From not after To, and cap To at PeriodMax.
 * Invalid or unchanged results are dropped without a notification, so assigning a property to
 * itself re-validates it. periodTo also keeps showFutureYears in step with whether To passes the
 * published period.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Controls;
using Newtonsoft.Json;

using BelreVo.QRLib.Data;
using BelreVo.QRLib.Report;
using Formula = BelreVo.QRLib.Data.Formula;

namespace QuickReportUI
{
   class OptCompanyReport : ReportOpt, INotifyPropertyChanged
   {
      public List<Period> LsRow
      {
         get { return ls_row; }
      }

      public List<Formula> LsColumn
      {
         get { return ls_column; }
      }

      public List<Identifier> LsIdentifier
      {
         get { return ls_identifier; }
      }

      /// <summary>
      /// The numbers are only initial list capacities, not limits.
      /// </summary>
      private List<Period> ls_row = new List<Period>(10);
      private List<Formula> ls_column = new List<Formula>(10);
      private List<Identifier> ls_identifier = new List<Identifier>(1);

      public class Settings : INotifyPropertyChanged
      {
         public Identifier localcurrency { get; set; }
         public Identifier currency { get; set; }
         private PeriodType _periodType;
         public PeriodType periodType
         {
            get { return _periodType; }
            set { _periodType = value; NotifyPropertyChanged("periodType"); }
         }

         private PeriodSlice _periodSlice;
         public PeriodSlice periodSlice
         {
            get { return _periodSlice; }
            set { _periodSlice = value; NotifyPropertyChanged("periodSlice"); }
         }

         private string _periodFrom;
         public string periodFrom
         {
            get { return _periodFrom; }
            // Invalid input is ignored and the old value kept. Otherwise both ends are snapped to
            // the start of the period type, and a From later than To becomes To. With no To yet,
            // the value is compared with itself.
            set
            {
               Period dF = new Period(value);
               if (dF.IsInvalid())
                  return;

               Period dT = new Period(_periodTo == null ? value : _periodTo);
               if (!dF.IsPeriodType(_periodType))
                  dF.SetBeginOf(_periodType);
               if (!dT.IsPeriodType(_periodType))
                  dT.SetBeginOf(_periodType);
               if (dF > dT)
                  dF = dT;
               // Notifies only on a real change, which stops self-assignments from raising events
               // in a loop.
               if (_periodFrom == dF.AsString())
                  return;

               _periodFrom = dF.AsString();
               NotifyPropertyChanged("periodFrom");
            }
         }

         private string _periodTo;
         public string periodTo
         {
            get { return _periodTo; }
            // The value is snapped to the end of the period type, capped at PeriodMax, and raised
            // to From (snapped to its start) when it falls below it. The order means From wins
            // over the cap if From is beyond PeriodMax.
            set
            {
               Period d = new Period(value);
               if (d.IsInvalid())
                  return;

               Period dPubMax = PeriodMax(_periodType);
               if (!d.IsPeriodType(_periodType))
                  d.SetEndOf(_periodType);
               if (d > dPubMax)
                  d = dPubMax;

               Period dFrom = new Period(_periodFrom == null ? value : _periodFrom);
               if (!dFrom.IsPeriodType(_periodType))
                  dFrom.SetBeginOf(_periodType);
               if (d < dFrom)
                  d = dFrom;

               if (_periodTo == d.AsString())
                  return;
               _periodTo = d.AsString();

               // set checkbox future years depending on eTo
               bool bFutureYears = d > PeriodPub(_periodType);
               if (bFutureYears != showFutureYears)
                  showFutureYears = bFutureYears;

               NotifyPropertyChanged("periodTo");
            }
         }
         /// <summary>
         /// Published period of the current type, moved forward by that type's estimate count when
         /// future years are shown.
         /// </summary>
         public Period PeriodEst()
         {
            // calculate Est
            Period dtEst = PeriodPub(_periodType);
            if (_showFutureYears)
            {
               if (_periodType == PeriodType.eYear)
                  dtEst += NbEstimateY;
               else if (_periodType == PeriodType.eSemester)
                  dtEst += NbEstimateH;
               else
                  dtEst += NbEstimateQ;
            }
            return dtEst;
         }

         /// <summary>
         /// With future years shown, To may go up to the end of a fixed far period; otherwise only
         /// up to the published period.
         /// </summary>
         public Period PeriodMax(PeriodType periodType)
         {
            if (_showFutureYears)
               return new Period("2050").GetEndOfPeriod(periodType);

            return PeriodPub(periodType);
         }

         /// <summary>
         /// Any type other than year or semester uses the quarterly period.
         /// </summary>
         public Period PeriodPub(PeriodType periodType)
         {
            return periodType == PeriodType.eYear ? periodY : (periodType == PeriodType.eSemester ? periodH : periodQ);
         }

         private bool _ascendingTimeAxis;
         public bool ascendingTimeAxis
         {
            get { return _ascendingTimeAxis; }
            set { _ascendingTimeAxis = value; NotifyPropertyChanged("ascendingTimeAxis"); }
         }

         private bool _showFutureYears;
         public bool showFutureYears
         {
            get { return _showFutureYears; }
            set { _showFutureYears = value; NotifyPropertyChanged("showFutureYears"); }
         }

         public bool canShowFutureYears { get; set; }

         public int NbEstimateY { get; set; }
         public int NbEstimateH { get; set; }
         public int NbEstimateQ { get; set; }

         /// <summary>
         /// The published periods are serialized through PeriodConverter.
         /// </summary>
         [JsonConverter(typeof(PeriodConverter))]
         public Period periodY { get; set; }
         [JsonConverter(typeof(PeriodConverter))]
         public Period periodH { get; set; }
         [JsonConverter(typeof(PeriodConverter))]
         public Period periodQ { get; set; }

         private bool _transposed;
         public bool transposed
         {
            get { return _transposed; }
            set { _transposed = value; NotifyPropertyChanged("transposed"); }
         }

         private ExcelOutput _excelOutput;
         public ExcelOutput excelOutput
         {
            get { return _excelOutput; }
            set { _excelOutput = value; NotifyPropertyChanged("excelOutput"); }
         }

         public eFQLMode fqlMode { get; set; }

         public int xrptMode { get; set; }
         public bool showInputs { get; set; }


         #region INotifyPropertyChanged implementation
         public event PropertyChangedEventHandler PropertyChanged;
         void NotifyPropertyChanged(String propertyName)
         {
            if (PropertyChanged != null)
               PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
         }
         #endregion
      }
      /// <summary>
      /// Replacing the whole Settings object raises "settings" on the report. Handlers attached to
      /// the old object stay on it.
      /// </summary>
      private Settings _settings = new Settings();
      public Settings settings
      {
         get { return _settings; }
         set { _settings = value; NotifyPropertyChanged("settings"); }
      }

      #region INotifyPropertyChanged implementation

      public event PropertyChangedEventHandler PropertyChanged;

      private void NotifyPropertyChanged(string propertyName)
      {
         if (PropertyChanged != null)
         {
            PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
         }
      }

      #endregion
   }
}
