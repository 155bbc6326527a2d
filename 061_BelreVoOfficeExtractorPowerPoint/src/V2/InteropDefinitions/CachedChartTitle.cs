/*
 * Wraps one chart title and reads its text once through ChartTitleDefinition.Text, caching either
 * the string or the fact that no string came back.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Entities;
using Microsoft.Office.Interop.PowerPoint;
using System;
using System.Runtime.InteropServices;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    public sealed class CachedChartTitle : ICachedChartTitle
    {
        private readonly ChartTitle _element;

        public CachedChartTitle(ChartTitle element)
        {
            _element = element;
        }

        public ChartTitle Element
        {
            get { return _element; }
        }

        /// <summary>
        /// 0 before the first read, 1 once a non-null string is stored, 2 after a null result or a
        /// caught exception; state 2 is not retried.
        /// </summary>
        private byte _state_Text;
        private string _value_Text;
        public bool TryGetText(out string value)
        {
            if (_state_Text == 0)
            {
                try
                {
                    _value_Text = ChartTitleDefinition.Text(_element);
                    _state_Text = _value_Text != null ? (byte)1 : (byte)2;
                }
                catch (COMException)
                {
                    _state_Text = 2;
                }
                catch (Exception)
                {
                    _state_Text = 2;
                }
            }
            
            value = _value_Text;
            return _state_Text == 1;
        }

        /// <summary>
        /// Returns the cached text or null; an empty string counts as a stored value.
        /// </summary>
        public string Text
        {
            get
            {
                string value;
                TryGetText(out value);
                return value;
            }
        }
    }
}
