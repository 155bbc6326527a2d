/*
 * Offers the values of one resample enum as display strings for a series and applies the chosen
 * one. The enum values are keyed by their display description, the selection is held as that
 * string, and Apply maps it back to the enum value before sending it to the series.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model.SystemWidePreferences;
using System.Threading.Tasks;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.ChartOptions
{
    public class ResampleMethodViewModel<T> : ViewModelBase where T : struct, IConvertible
    {
        internal ResampleMethodViewModel(
            SeriesProxy series, 
            ChartProxy chart, 
            IServiceProvider services
            ) : base(services)
        {
            _series = series;
            _chart = chart;
            IList<T> resampleMethodList = Enum.GetValues(typeof(T)) as IList<T>;
            // Keys are display descriptions, so two enum values with the same description make
            // ToDictionary throw.
            _resampleMethodDictionary = resampleMethodList.ToDictionary(c => (c as Enum)?.GetDisplayDescription());
            _resampleMethods = _resampleMethodDictionary.Keys;
            // The original choice is kept separately so that ResampleMethodChanged can compare
            // against it; the comparison is by string.
            _origSelectedResampleMethod = _series.GetResampleMethod<T>().GetDisplayDescription();
            _selectedResampleMethod = _series.GetResampleMethod<T>().GetDisplayDescription();    
        }

        public IEnumerable<string> ResampleMethods => _resampleMethods;

        public bool ResampleMethodChanged => !_selectedResampleMethod.Equals(_origSelectedResampleMethod);
        
        public string SelectedResampleMethod
        {
            get => _selectedResampleMethod;
            set => _selectedResampleMethod = value;
        }

        public Task Apply()
        {
            // A selection with no matching key leaves resampleMethod at default(T). Apply always
            // sends a value, even when the selection is unchanged.
            _resampleMethodDictionary.TryGetValue(_selectedResampleMethod, out var resampleMethod);
            return _series.ApplyResampleMethodAsync(resampleMethod);
        }

        private readonly SeriesProxy _series;
        private readonly ChartProxy _chart;
        private readonly IDictionary<string, T> _resampleMethodDictionary;
        private readonly IEnumerable<string> _resampleMethods;
        private string _selectedResampleMethod;
        private string _origSelectedResampleMethod;
    }
}
