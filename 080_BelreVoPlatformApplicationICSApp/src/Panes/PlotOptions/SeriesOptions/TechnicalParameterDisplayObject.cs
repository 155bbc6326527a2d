namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions.SeriesOptions
{
    using Infrastructure;
    using InputMasks;
    using Model;
    using Model.SystemWidePreferences;
    using Model.TechnicalParameters;
    using System;
    using System.ComponentModel;
    using System.Windows;
    using System.Windows.Controls;
    using Core;
    using General;
    using Utilities;
    using EnumExtensionMethods = BelreVo.Platform.Application.ICS.Core.EnumExtensionMethods;

    /// <summary>
    /// This class is used to convert the technical parameter mnemonic map
    /// to a class that can be used for the option panel's display.
    /// </summary>
    public class TechnicalParameterDisplayObject : DataTemplateSelector, IDataErrorInfo
    {
        /// <summary>
        /// A Mask to make sure that integer fields have appropriate input
        /// format, which can only be a positive integer.
        /// </summary>
        private readonly IInputMask _positiveIntsMask = new PositiveIntegerMask();

        /// <summary>
        /// A Mask to make sure that floating point fields has appropriate input
        /// format, which can only be a positive float number.
        /// </summary>
        private readonly IInputMask _positiveDoublesMask = new PositiveDoubleMask();

        /// <summary>
        /// Last accepted value; invalid input is reset to it.
        /// </summary>
        private string _defaultValue;
        /// <summary>
        /// Is this STD of Bollinger Bands technical parameter?
        /// 
        /// The STD TP is a double value, the other TPs are integers.
        /// </summary>
        private bool _isBollingerStd;

        /// <summary>
        /// Gets or sets the key: the technical parameter mnemonic
        /// </summary>
        public string Key { get; set; }

        /// <summary>
        /// This is not the technical parameter name. This is the display
        /// string
        /// </summary>
        public string DisplayString { get; set; }

        /// <summary>
        /// Gets or sets the value: the technical parameter value.
        /// </summary>
        public string Value { get; set; }

        
        /// <summary>
        /// The positive integers mask.
        /// </summary>
        /// <value>The positive integers mask.</value>
        public IInputMask PositiveIntsMask
        {
            get
            {
                return _positiveIntsMask;
            }
        }

        /// <summary>
        /// The positive doubles mask.
        /// </summary>
        /// <value>The positive doubles mask.</value>
        public IInputMask PositiveDoublesMask
        {
                    get
                    {
                        return _positiveDoublesMask;
                    }
        }

        /// <summary>
        /// An integer template.
        /// </summary>
        public DataTemplate IntTemplate { get; set; }

        /// <summary>
        /// A floating point template.
        /// </summary>
        public DataTemplate FloatTemplate { get; set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="TechnicalParameterDisplayObject" /> class.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="value">The value.</param>
        public TechnicalParameterDisplayObject(string key, string value)
        {
            Key = key;
            Value = value;
            _defaultValue = value;

            // Keys that do not match a TechnicalParameters description fall back to
            // OBVSignalPeriod, which gets an empty display string.
            TechnicalParameters enumTPs;
            if (!EnumExtensionMethods.TryGetEnumFromDescription(typeof(TechnicalParameters), key, out enumTPs))
            {
                enumTPs = TechnicalParameters.VolumeMovingAverage;
            }

            if (enumTPs.Equals(TechnicalParameters.VolumeMovingAverage))
            {
                DisplayString = string.Empty;
            }
            else
            {
                DisplayString = enumTPs.GetDisplayDescription();
            }

            // Only the Bollinger standard deviation is a double; every other parameter is
            // validated as an integer.
            if (enumTPs.GetDescription().Equals(TechnicalParameters.BollingerStandardDeviation.GetDescription()))
            {
                _isBollingerStd = true;
            }
        }

        /// <summary>
        /// Parameterless form leaves _isBollingerStd false, so it validates as an integer.
        /// </summary>
        public TechnicalParameterDisplayObject()
        {
            this.Key = string.Empty;
            this.DisplayString = string.Empty;
            this.Value = string.Empty;
        }

        /// <summary>
        /// Selects the template.
        /// </summary>
        /// <param name="item">The item.</param>
        /// <param name="container">The container.</param>
        /// <returns>The data template to use.</returns>
        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            // Throws if item is not a TechnicalParameterDisplayObject, since the cast result is
            // dereferenced directly.
            if ((item as TechnicalParameterDisplayObject)._isBollingerStd)
            {
                return FloatTemplate;
            }

            return IntTemplate;
        }

        /// <summary>
        /// Gets the error.
        /// </summary>
        /// <value>The error.</value>
        public string Error
        {
            get
            {
                return null;
            }
        }

        /// <summary>
        /// Gets the field's error message for the property with the given name.
        /// </summary>
        /// <param name="columnName">Property to check for errors.</param>
        /// <returns>The error message for the property. The default is an empty string ("").</returns>
        public string this[string columnName]
        {
            get
            {
                var errMsg = string.Empty;

                // The indexer both validates and resets Value, so reading it has side effects.
                if (_isBollingerStd)
                {
                    // A negative value reverts to the last accepted one; zero passes this check.
                    if (Value.Convert<double>() < 0f)
                    {
                        errMsg = PlotOptionsResources.STDMustBeGreaterThanZero;
                        Value = _defaultValue;
                    }
                }
                else
                {
                    // Integers must be at least 2; for example 1 reverts to the last accepted
                    // value, while 5 becomes the new accepted value.
                    if (Value.Convert<int>() <= 1)
                    {
                        errMsg = PlotOptionsResources.IntegerMustBeGreaterThanOne;
                        Value = _defaultValue;
                    }
                    else
                    {
                        // The double branch never updates _defaultValue, so it stays at the value
                        // given to the constructor.
                        _defaultValue = Value;
                    }
                }

                return errMsg;
            }
        }
    }
}
