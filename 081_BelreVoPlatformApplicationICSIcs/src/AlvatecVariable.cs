/*
 * Wraps a template variable element: its id, data type, read-only flag, minimum and maximum value
 * text, and its stored current values. CurrentValues converts the whole stored array to and from
 * plain strings through ToStrings and ToXStrings. CurrentValue works only on the first entry, so
 * setting it on a multi-valued variable leaves the later entries unchanged.
 */
using System.Collections.Generic;
using System.Linq;

using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
    public class AlvatecVariable : IcsObject<FdsVariableElement>
    {
        public string Id
        {
            get
            {
                return this.XmlElement.Id;
            }
            set
            {
                this.XmlElement.Id = value;
            }
        }

        public string MaxValues
        {
            get
            {
                return this.XmlElement.MaxVals;
            }
            set
            {
                this.XmlElement.MaxVals = value;
            }
        }

        public string MinValues
        {
            get
            {
                return this.XmlElement.MinVals;
            }
            set
            {
                this.XmlElement.MinVals = value;
            }
        }

        public string DataType
        {
            get
            {
                return this.XmlElement.DataType;
            }
            set
            {
                this.XmlElement.DataType = value;
            }
        }

        public bool ReadOnly
        {
            get
            {
                return this.XmlElement.ReadOnly;
            }
            set
            {
                this.XmlElement.ReadOnly = value;
            }
        }

        public IEnumerable<string> CurrentValues
        {
            get
            {
                return this.XmlElement.CurrentValue.ToStrings();
            }
            set
            {
                // A null sequence clears the stored values instead of storing an empty array.
                if (value == null)
                {
                    this.XmlElement.CurrentValue = null;
                    return;
                }
                this.XmlElement.CurrentValue = value.ToXStrings();
            }
        }

        public string CurrentValue
        {
            get
            {
                // When nothing is stored, the single value reads as an empty string rather than
                // null.
                if (this.XmlElement.CurrentValue != null)
                {
                      return this.XmlElement.CurrentValue.First().ToString();
                }
                return "";
            }
            set
            {
                // Overwrites only the first slot; with no stored values a single entry is created.
                var converted = new[] { value }.ToXStrings();
                // A null array and an empty array are treated alike: both are replaced by a
                // one-entry array holding the converted value.
                if (this.XmlElement.CurrentValue == null || this.XmlElement.CurrentValue.Length == 0)
                {
                    this.XmlElement.CurrentValue = converted;
                    return;
                }
                // The new value is written into the existing array. For example, stored values a,
                // b, c set to x become x, b, c.
                this.XmlElement.CurrentValue.SetValue(converted.First(), 0);
            }
        }

        internal AlvatecVariable(FdsVariableElement XmlElement)
            : base(XmlElement)
        {
        }

        public AlvatecVariable()
            : this(new FdsVariableElement())
        {
        }
    }
}
