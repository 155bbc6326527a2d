/*
 * Lets a settings tab edit twenty integer indicator settings and one double standard-deviation
 * setting without touching the wrapper until the edit is committed. The constructor copies the
 * wrapper's values into a name-keyed dictionary and snapshots both that dictionary and the double.
 * The bound properties then read and write only this working copy, and the IDataErrorInfo indexer
 * reports values that break the range rules. EndEdit logs the changed values and records whether
 * anything differs from the snapshot. It then writes every value back to the wrapper, putting the
 * start value in place of any invalid one; BeginEdit and CancelEdit do nothing.
 */
using BelreVo.Platform.Application.ICS.Application.InputMasks;
using BelreVo.Platform.Application.ICS.Extensions.DoubleExtensions;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Logging;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Dynamic;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.ApplicationSettings
{
    public class IndicatorParametersTabViewModel : ChartOptions.ITabViewModel, IEditableObject, IDataErrorInfo
    {
        /// <summary>
        /// Each instance creates its own mask objects and exposes them read-only through
        /// PositiveIntsMask and PositiveDoublesMask.
        /// </summary>
        private readonly IInputMask _positiveIntsMask = new PositiveIntegerMask();
        private readonly IInputMask _positiveDoublesMask = new PositiveDoubleMask();

        /// <summary>
        /// Each string equals the name of its property below, so a column name passed to the
        /// indexer can be used directly as a dictionary key; the same strings become the member
        /// names in the usage log object.
        /// </summary>
        public static readonly string Simple1Name = "Simple1";
        public static readonly string Simple2Name = "Simple2";
        public static readonly string Simple3Name = "Simple3";
        public static readonly string VolumeName = "Volume";
        public static readonly string Exponential1Name = "Exponential1";
        public static readonly string Exponential2Name = "Exponential2";
        public static readonly string Exponential3Name = "Exponential3";
        public static readonly string NetSharesName = "NetShares";
        public static readonly string ADXSmoothingName = "ADXSmoothing";
        public static readonly string BollingerWindowPeriodsName = "BollingerWindowPeriods";
        /// <summary>
        /// This is the only name that is never a dictionary key; its value lives in the
        /// BollingerWindowStandardDeviations double property, and the indexer checks for it before
        /// doing any dictionary lookup.
        /// </summary>
        public static readonly string BollingerWindowSTDName = "BollingerWindowStandardDeviations";
        public static readonly string MACDShorterEMAName = "MACDShorterEMA";
        public static readonly string MACDLongerEMAName = "MACDLongerEMA";
        public static readonly string MACDSignalName = "MACDSignal";
        public static readonly string PriceROCName = "PriceROC";
        public static readonly string RelativeStrengthIndexName = "RelativeStrengthIndex";
        public static readonly string StochasticOscillatorKPeriodsName = "StochasticOscillatorKPeriods";
        public static readonly string StochasticOscillatorKSlowingPeriodsName = "StochasticOscillatorKSlowingPeriods";
        public static readonly string StochasticOscillatorDPeriodsName = "StochasticOscillatorDPeriods";
        public static readonly string WilliamsRName = "WilliamsR";
        public static readonly string MoneyFlowName = "MoneyFlow";

        public IInputMask PositiveIntsMask => _positiveIntsMask;

        public IInputMask PositiveDoublesMask => _positiveDoublesMask;

        /// <summary>
        /// Working copy of the integer settings; the constructor fills all twenty keys, and
        /// afterwards the property setters only overwrite existing keys, so the key set stays
        /// fixed.
        /// </summary>
        private readonly IDictionary<string, int> _intSettingsMap = new Dictionary<string, int>();
        /// <summary>
        /// Hands out the live dictionary typed as an enumerable, so callers see current edits but
        /// cannot assign through this property.
        /// </summary>
        public IEnumerable<KeyValuePair<string, int>> IntSettingsMap => _intSettingsMap;

        private readonly ApplicationOptionsInfo _appInfo;
        private readonly ControllerStateWrapper _wrapper;
        /// <summary>
        /// Copy of the start values, used by EndEdit both to detect changes and as the fallback for
        /// any value that fails the greater-than-one rule.
        /// </summary>
        private readonly IDictionary<string, int> _startValueSnapshot;

        /// <summary>
        /// Start value of the standard-deviation setting, playing the same two roles as the
        /// snapshot dictionary.
        /// </summary>
        private readonly double _startBollingerWindowSTDValue;

        /// <summary>
        /// The snapshot must be taken only after every dictionary entry is filled, or the missing
        /// keys would throw in EndEdit's snapshot lookups.
        /// </summary>
        public IndicatorParametersTabViewModel(ControllerStateWrapper wrapper, ApplicationOptionsInfo appInfo)
        {
            _appInfo = appInfo;
            _intSettingsMap[Simple1Name] = wrapper.MovingAverage1;
            _intSettingsMap[Simple2Name] = wrapper.MovingAverage2;
            _intSettingsMap[Simple3Name] = wrapper.MovingAverage3;
            _intSettingsMap[VolumeName] = wrapper.VolumeMovingAverage;
            _intSettingsMap[Exponential1Name] = wrapper.ExponentialMovingAverage1;
            _intSettingsMap[Exponential2Name] = wrapper.ExponentialMovingAverage2;
            _intSettingsMap[Exponential3Name] = wrapper.ExponentialMovingAverage3;
            _intSettingsMap[NetSharesName] = wrapper.NetShares;
            _intSettingsMap[ADXSmoothingName] = wrapper.ADXSmoothing;
            _intSettingsMap[BollingerWindowPeriodsName] = wrapper.BollingerWindowPeriods;
            _intSettingsMap[MACDShorterEMAName] = wrapper.MACDShorter;
            _intSettingsMap[MACDLongerEMAName] = wrapper.MACDLonger;
            _intSettingsMap[MACDSignalName] = wrapper.MACDSignal;
            _intSettingsMap[PriceROCName] = wrapper.PriceROC;
            _intSettingsMap[RelativeStrengthIndexName] = wrapper.RelativeStrengthIndex;
            _intSettingsMap[StochasticOscillatorKPeriodsName] = wrapper.StochOcilK;
            _intSettingsMap[StochasticOscillatorDPeriodsName] = wrapper.StochOcilD;
            _intSettingsMap[StochasticOscillatorKSlowingPeriodsName] = wrapper.StochOcilKSlowing;
            _intSettingsMap[WilliamsRName] = wrapper.WilliamsR;
            _intSettingsMap[MoneyFlowName] = wrapper.MoneyFlow;

            _startValueSnapshot = new Dictionary<string, int>(_intSettingsMap);
            // One chained assignment sets both the start value and the editable property, so they
            // are equal until the user edits.
            _startBollingerWindowSTDValue = BollingerWindowStandardDeviations = wrapper.BollingerStdDevs;
            _wrapper = wrapper;
        }

        /// <summary>
        /// Returns an empty string when the value passes and a message otherwise: a value of 1 or
        /// less fails and 2 passes, while the standard deviation accepts 0.0 and rejects -0.5; any
        /// other column name must be a dictionary key, since the lookup throws KeyNotFoundException
        /// for an unknown key.
        /// </summary>
        public string this[string columnName]
        {
            get
            {
                string validationResult = string.Empty;

                if (columnName.Equals(BollingerWindowSTDName))
                {
                    // 0 is acceptable.
                    if (BollingerWindowStandardDeviations < 0.0)
                    {
                        validationResult = ApplicationSettingsDialogStrings.STDMustBeGreaterThanZero;
                    }
                }
                else if (_intSettingsMap[columnName] <= 1)
                {
                    validationResult = ApplicationSettingsDialogStrings.IntegerMustBeGreaterThanOne;
                }

                return validationResult;
            }
        }

        /// <summary>
        /// Null here means no object-level error; only per-property results from the indexer are
        /// reported.
        /// </summary>
        public string Error => null;

        // This section contains the current property values (gets) for this tab, which will
        // supply the XAML layer's bindings when the tab is first loaded.
        #region Get Properties
        public string Name => ApplicationSettingsDialogStrings.IndicatorParametersTabName;

        /// <summary>
        /// Not stored in the dictionary, so it is validated, logged and written back by separate
        /// code paths that allow zero.
        /// </summary>
        public double BollingerWindowStandardDeviations { get; set; }

        /// <summary>
        /// Like every integer property below, it reads and writes its dictionary entry only; the
        /// setter does no range check, so a value such as 0 is stored and shown as an error by the
        /// indexer until EndEdit replaces it.
        /// </summary>
        public int Simple1
        {
            get
            {
                return _intSettingsMap[Simple1Name];
            }
            set
            {
                _intSettingsMap[Simple1Name] = value;
            }
        }

        public int Simple2
        {
            get
            {
                return _intSettingsMap[Simple2Name];
            }
            set
            {
                _intSettingsMap[Simple2Name] = value;
            }
        }

        public int Simple3
        {
            get
            {
                return _intSettingsMap[Simple3Name];
            }
            set
            {
                _intSettingsMap[Simple3Name] = value;
            }
        }

        /// <summary>
        /// Stored under VolumeName and written back to the wrapper's VolumeMovingAverage.
        /// </summary>
        public int Volume
        {
            get
            {
                return _intSettingsMap[VolumeName];
            }
            set
            {
                _intSettingsMap[VolumeName] = value;
            }
        }

        public int Exponential1
        {
            get
            {
                return _intSettingsMap[Exponential1Name];
            }
            set
            {
                _intSettingsMap[Exponential1Name] = value;
            }
        }

        public int Exponential2
        {
            get
            {
                return _intSettingsMap[Exponential2Name];
            }
            set
            {
                _intSettingsMap[Exponential2Name] = value;
            }
        }

        public int Exponential3
        {
            get
            {
                return _intSettingsMap[Exponential3Name];
            }
            set
            {
                _intSettingsMap[Exponential3Name] = value;
            }
        }

        public int NetShares
        {
            get
            {
                return _intSettingsMap[NetSharesName];
            }
            set
            {
                _intSettingsMap[NetSharesName] = value;
            }
        }

        public int ADXSmoothing
        {
            get
            {
                return _intSettingsMap[ADXSmoothingName];
            }
            set
            {
                _intSettingsMap[ADXSmoothingName] = value;
            }
        }

        /// <summary>
        /// Integer window length, kept apart from the double standard-deviation setting that uses
        /// the other Bollinger name.
        /// </summary>
        public int BollingerWindowPeriods
        {
            get
            {
                return _intSettingsMap[BollingerWindowPeriodsName];
            }
            set
            {
                _intSettingsMap[BollingerWindowPeriodsName] = value;
            }
        }

        /// <summary>
        /// Written back to the wrapper's MACDShorter, paired with MACDLongerEMA below.
        /// </summary>
        public int MACDShorterEMA
        {
            get
            {
                return _intSettingsMap[MACDShorterEMAName];
            }
            set
            {
                _intSettingsMap[MACDShorterEMAName] = value;
            }
        }

        public int MACDLongerEMA
        {
            get
            {
                return _intSettingsMap[MACDLongerEMAName];
            }
            set
            {
                _intSettingsMap[MACDLongerEMAName] = value;
            }
        }

        public int MACDSignal
        {
            get
            {
                return _intSettingsMap[MACDSignalName];
            }
            set
            {
                _intSettingsMap[MACDSignalName] = value;
            }
        }

        public int PriceROC
        {
            get
            {
                return _intSettingsMap[PriceROCName];
            }
            set
            {
                _intSettingsMap[PriceROCName] = value;
            }
        }

        public int RelativeStrengthIndex
        {
            get
            {
                return _intSettingsMap[RelativeStrengthIndexName];
            }
            set
            {
                _intSettingsMap[RelativeStrengthIndexName] = value;
            }
        }

        /// <summary>
        /// The wrapper counterparts of the three stochastic settings are StochOcilK,
        /// StochOcilKSlowing and StochOcilD.
        /// </summary>
        public int StochasticOscillatorKPeriods
        {
            get
            {
                return _intSettingsMap[StochasticOscillatorKPeriodsName];
            }
            set
            {
                _intSettingsMap[StochasticOscillatorKPeriodsName] = value;
            }
        }

        public int StochasticOscillatorKSlowingPeriods
        {
            get
            {
                return _intSettingsMap[StochasticOscillatorKSlowingPeriodsName];
            }
            set
            {
                _intSettingsMap[StochasticOscillatorKSlowingPeriodsName] = value;
            }
        }

        public int StochasticOscillatorDPeriods
        {
            get
            {
                return _intSettingsMap[StochasticOscillatorDPeriodsName];
            }
            set
            {
                _intSettingsMap[StochasticOscillatorDPeriodsName] = value;
            }
        }

        public int WilliamsR
        {
            get
            {
                return _intSettingsMap[WilliamsRName];
            }
            set
            {
                _intSettingsMap[WilliamsRName] = value;
            }
        }

        /// <summary>
        /// Last of the twenty dictionary-backed settings; EndEdit writes each of them back one by
        /// one.
        /// </summary>
        public int MoneyFlow
        {
            get
            {
                return _intSettingsMap[MoneyFlowName];
            }
            set
            {
                _intSettingsMap[MoneyFlowName] = value;
            }
        }
        #endregion

        /// <summary>
        /// Nothing to capture here because the constructor already built the working copy and the
        /// snapshot.
        /// </summary>
        public void BeginEdit()
        {

        }

        /// <summary>
        /// Same integer rule as the indexer: 2 returns true, 1 or 0 returns false; the key must
        /// exist in the dictionary.
        /// </summary>
        private bool validValue(string columnName)
        {
            if (_intSettingsMap[columnName] <= 1)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Adds a member only when the edited value is valid and differs from oldValue, so a value
        /// changed to 1 is never logged; the cast to the collection interface lets the member name
        /// come from a runtime string.
        /// </summary>
        private void SetLogObjectProperty(ExpandoObject logObj, string newMapKey, int oldValue)
        {
            if (validValue(newMapKey) && _intSettingsMap[newMapKey] != oldValue)
            {
                ((ICollection<KeyValuePair<string, object>>)logObj).Add(new KeyValuePair<string, object>(newMapKey, _intSettingsMap[newMapKey]));
            }
        }

        /// <summary>
        /// The comparisons read the wrapper's current values, so they show real changes only while
        /// the wrapper still holds the start values; EndEdit calls this before writing back for
        /// that reason.
        /// </summary>
        private void LogChangedSettings()
        {
            LogUsageUtilities.TryLogAsJsonValue<object>(
                LoggingConstants.UsageLogging,
                "DefaultIndicatorParametersChanged",
                () =>
                {
                    // The object starts empty and gains members only for changed valid settings;
                    // every added value is a boxed int or a double and is never null, so the final
                    // Any check amounts to whether at least one member was added, and with none
                    // the lambda returns null.
                    dynamic logObj = new ExpandoObject();
                    SetLogObjectProperty(logObj, Simple1Name, _wrapper.MovingAverage1);
                    SetLogObjectProperty(logObj, Simple2Name, _wrapper.MovingAverage2);
                    SetLogObjectProperty(logObj, Simple3Name, _wrapper.MovingAverage3);
                    SetLogObjectProperty(logObj, VolumeName, _wrapper.VolumeMovingAverage);
                    SetLogObjectProperty(logObj, Exponential1Name, _wrapper.ExponentialMovingAverage1);
                    SetLogObjectProperty(logObj, Exponential2Name, _wrapper.ExponentialMovingAverage2);
                    SetLogObjectProperty(logObj, Exponential3Name, _wrapper.ExponentialMovingAverage3);
                    SetLogObjectProperty(logObj, NetSharesName, _wrapper.NetShares);
                    SetLogObjectProperty(logObj, ADXSmoothingName, _wrapper.ADXSmoothing);
                    SetLogObjectProperty(logObj, BollingerWindowPeriodsName, _wrapper.BollingerWindowPeriods);
                    SetLogObjectProperty(logObj, MACDShorterEMAName, _wrapper.MACDShorter);
                    SetLogObjectProperty(logObj, MACDLongerEMAName, _wrapper.MACDLonger);
                    SetLogObjectProperty(logObj, MACDSignalName, _wrapper.MACDSignal);
                    SetLogObjectProperty(logObj, PriceROCName, _wrapper.PriceROC);
                    SetLogObjectProperty(logObj, RelativeStrengthIndexName, _wrapper.RelativeStrengthIndex);
                    SetLogObjectProperty(logObj, StochasticOscillatorKPeriodsName, _wrapper.StochOcilK);
                    SetLogObjectProperty(logObj, StochasticOscillatorDPeriodsName, _wrapper.StochOcilD);
                    SetLogObjectProperty(logObj, StochasticOscillatorKSlowingPeriodsName, _wrapper.StochOcilKSlowing);
                    SetLogObjectProperty(logObj, WilliamsRName, _wrapper.WilliamsR);
                    SetLogObjectProperty(logObj, MoneyFlowName, _wrapper.MoneyFlow);

                    // Mirrors the indexer's rule for the double: a negative value is never logged,
                    // while 0.0 is logged if it differs from the wrapper's value.
                    if (!BollingerWindowStandardDeviations.AlmostEqual(_wrapper.BollingerStdDevs)
                        && BollingerWindowStandardDeviations >= 0.0)
                    {
                        logObj.BollingerWindowStdDevs = BollingerWindowStandardDeviations;
                    }

                    // Only return if there is a new value.
                    return ((IDictionary<string, object>)logObj).Values.Any(value => value != null) ? logObj : null;
                });
        }

        // This method is called when the tab needs to save out the
        // state of its page to the Wrapper.
        public void EndEdit()
        {
            // Runs before the write-back below so the log compares against values the wrapper held
            // before this commit.
            LogChangedSettings();

            // Compares against the snapshot and includes invalid edits, so changing Simple1 from
            // 20 to 1 sets IndicatorsChanged to true even though the wrapper keeps 20; undoing an
            // edit back to its start value leaves the flag false.
            _appInfo.IndicatorsChanged =
                _intSettingsMap.Any(e => !_startValueSnapshot[e.Key].Equals(e.Value))
                || !_startBollingerWindowSTDValue.AlmostEqual(BollingerWindowStandardDeviations);

            // Each line writes the edited value if it is greater than one and the start value
            // otherwise: an edit to 14 is stored as 14, an edit to 0 is replaced by the snapshot
            // value.
            _wrapper.MovingAverage1 = validValue(Simple1Name) ? _intSettingsMap[Simple1Name] : _startValueSnapshot[Simple1Name];
            _wrapper.MovingAverage2 = validValue(Simple2Name) ? _intSettingsMap[Simple2Name] : _startValueSnapshot[Simple2Name];
            _wrapper.MovingAverage3 = validValue(Simple3Name) ? _intSettingsMap[Simple3Name] : _startValueSnapshot[Simple3Name];
            _wrapper.VolumeMovingAverage = validValue(VolumeName) ? _intSettingsMap[VolumeName] : _startValueSnapshot[VolumeName];
            _wrapper.ExponentialMovingAverage1 = validValue(Exponential1Name) ? _intSettingsMap[Exponential1Name] : _startValueSnapshot[Exponential1Name];
            _wrapper.ExponentialMovingAverage2 = validValue(Exponential2Name) ? _intSettingsMap[Exponential2Name] : _startValueSnapshot[Exponential2Name];
            _wrapper.ExponentialMovingAverage3 = validValue(Exponential3Name) ? _intSettingsMap[Exponential3Name] : _startValueSnapshot[Exponential3Name];
            _wrapper.NetShares = validValue(NetSharesName) ? _intSettingsMap[NetSharesName] : _startValueSnapshot[NetSharesName];
            _wrapper.ADXSmoothing = validValue(ADXSmoothingName) ? _intSettingsMap[ADXSmoothingName] : _startValueSnapshot[ADXSmoothingName];
            _wrapper.BollingerWindowPeriods = validValue(BollingerWindowPeriodsName) ? _intSettingsMap[BollingerWindowPeriodsName] : _startValueSnapshot[BollingerWindowPeriodsName];
            _wrapper.MACDShorter = validValue(MACDShorterEMAName) ? _intSettingsMap[MACDShorterEMAName] : _startValueSnapshot[MACDShorterEMAName];
            _wrapper.MACDLonger = validValue(MACDLongerEMAName) ? _intSettingsMap[MACDLongerEMAName] : _startValueSnapshot[MACDLongerEMAName];
            _wrapper.MACDSignal = validValue(MACDSignalName) ? _intSettingsMap[MACDSignalName] : _startValueSnapshot[MACDSignalName];
            _wrapper.PriceROC = validValue(PriceROCName) ? _intSettingsMap[PriceROCName] : _startValueSnapshot[PriceROCName];
            _wrapper.RelativeStrengthIndex = validValue(RelativeStrengthIndexName) ? _intSettingsMap[RelativeStrengthIndexName] : _startValueSnapshot[RelativeStrengthIndexName];
            _wrapper.StochOcilK = validValue(StochasticOscillatorKPeriodsName) ? _intSettingsMap[StochasticOscillatorKPeriodsName] : _startValueSnapshot[StochasticOscillatorKPeriodsName];
            _wrapper.StochOcilD = validValue(StochasticOscillatorDPeriodsName) ? _intSettingsMap[StochasticOscillatorDPeriodsName] : _startValueSnapshot[StochasticOscillatorDPeriodsName];
            _wrapper.StochOcilKSlowing = validValue(StochasticOscillatorKSlowingPeriodsName) ? _intSettingsMap[StochasticOscillatorKSlowingPeriodsName] : _startValueSnapshot[StochasticOscillatorKSlowingPeriodsName];
            _wrapper.WilliamsR = validValue(WilliamsRName) ? _intSettingsMap[WilliamsRName] : _startValueSnapshot[WilliamsRName];
            _wrapper.MoneyFlow = validValue(MoneyFlowName) ? _intSettingsMap[MoneyFlowName] : _startValueSnapshot[MoneyFlowName];

            // A negative standard deviation falls back to the start value; zero and positive
            // values are written as edited.
            _wrapper.BollingerStdDevs = (BollingerWindowStandardDeviations < 0.0) ? _startBollingerWindowSTDValue : BollingerWindowStandardDeviations;
        }

        /// <summary>
        /// The wrapper is written only in EndEdit, so it keeps its values here, while the
        /// dictionary and double still hold the edits.
        /// </summary>
        public void CancelEdit()
        {
            // No action needed.
        }
    }
}
