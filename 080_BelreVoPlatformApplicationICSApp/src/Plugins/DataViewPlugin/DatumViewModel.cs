/*
 * Typed cell that keeps its value as T, as well as passing it to the base as IComparable.
 */
using System;

namespace BelreVo.Platform.Application.ICS.Application.Plugins.DataViewPlugin
{
    public class DatumViewModel<T> : BaseDatumViewModel where T : IComparable
    {
        private readonly T _data;
        
        public DatumViewModel(T data, string dataAsString, System.Windows.Media.Color textColor, System.Windows.Media.Color backgroundColor) : base(data, dataAsString, textColor, backgroundColor)
        {
            _data = data;
        }

        /// <summary>
        /// Hides the base Data. Callers holding a BaseDatumViewModel reference get the IComparable
        /// view of the same value.
        /// </summary>
        public new T Data
        {
            get
            {
                return _data;
            }
        }
    }
}
