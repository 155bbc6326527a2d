/*
 * Stores an enum value in a workbook document property as a number. It reads the value back, or a
 * default when the property is missing or holds an undefined number. The nested generic classes
 * take TEnum constrained to struct and TClass. WorkbookEnumProperty closes TClass over Enum, which
 * narrows TEnum to enum types. DeletableWorkbookProperty adds one value that removes the property
 * instead of storing it.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using MSCore = Microsoft.Office.Core;
using Utility = BelreVo.Interop.DataService;
namespace BelreVo.Utilities.Office.Excel
{
    /// <summary>
    /// Closes TClass over Enum; with the struct constraint, its nested
    /// WorkbookProperty&lt;TEnum&gt; then accepts only enum types.
    /// </summary>
    public class WorkbookEnumProperty : WorkbookPropertyBase<Enum>
    {
    }

    public abstract class WorkbookPropertyBase<TClass> where TClass : class
    {
        protected WorkbookPropertyBase() { }
        public class WorkbookProperty<TEnum> where TEnum : struct, TClass
        {
            public WorkbookProperty(string propertyName, TEnum defaultValue)
            {
                _propertyName = propertyName;
                _defaultValue = defaultValue;
            }

            /// <summary>
            /// A missing property gives the default. Otherwise the stored number is narrowed to
            /// short and checked against the defined members. For example, a stored 7 with no
            /// member 7 gives the default.
            /// </summary>
            public TEnum Get(
                ExcelApplication excel)
            {
                var property = excel.GetDocumentProperty(_propertyName);
                if (property == null)
                    return _defaultValue;
                int propertyValue = (int)property.Value;
                if (!Enum.IsDefined(typeof(TEnum), (short)propertyValue))
                {
                    return _defaultValue;
                }
                return (TEnum)Enum.ToObject(typeof(TEnum), (short)propertyValue);
            }

            public void Set(
                TEnum value,
                ExcelApplication excel)
            {
                // An undefined value throws InvalidEnumArgumentException that carries its integer
                // value, so it is never written.
                if (!Enum.IsDefined(typeof(TEnum), value))
                {
                    throw new InvalidEnumArgumentException(
                        "value",
                        (int)Convert.ChangeType(value, typeof(int), CultureInfo.InvariantCulture),
                        typeof(TEnum));
                }
                excel.SetDocumentProperty(_propertyName, value, MSCore.MsoDocProperties.msoPropertyTypeNumber);
            }

            /// <summary>
            /// Protected, so outside callers can remove the property only through SetOrDelete.
            /// </summary>
            protected void Delete(
                ExcelApplication excel)
            {
                excel.DeleteDocumentProperty(_propertyName);
            }

            protected readonly string _propertyName;
            private readonly TEnum _defaultValue;
        }

        public class DeletableWorkbookProperty<TEnum> : WorkbookProperty<TEnum>
            where TEnum : struct, TClass
        {
            public DeletableWorkbookProperty(
                string propertyName,
                TEnum defaultValue,
                TEnum deleteValue)
                : base(propertyName, defaultValue)
            {
                _deleteValue = deleteValue;
            }

            /// <summary>
            /// Writing the delete value removes the property instead, and Get then returns the
            /// default. Any other value goes through Set and its checks.
            /// </summary>
            public void SetOrDelete(
                TEnum value,
                ExcelApplication excel)
            {
                if (EqualityComparer<TEnum>.Default.Equals(value, _deleteValue))
                {
                    Delete(excel);
                }
                else
                {
                    Set(value, excel);
                }
            }

            private readonly TEnum _deleteValue;
        }
    }
}
