/*
 * Turns enum values into display text, and carries image paths, through attributes placed on enum
 * members. ObjTools finds one attribute on the member's field by reflection.
 * EnumDescriptionConverter uses it to show a DescriptionAttribute's text, falling back to the
 * member name. The two attribute classes store a path and convert it to an ImageSource only when
 * GetValue is called.
 */
using System.Windows.Data;
using System.Windows;
using System.Windows.Controls;
using System.Reflection;
using System;
using System.ComponentModel;
using System.Globalization;
using System.Windows.Media;

namespace BelreVo.QRLib
{
    static class ObjTools
    {
        public static object GetObjectFromTypeAndEnum(Type typeObj, Enum enumObj)
        {
            // The enum value's name picks its field, and all attributes on that field are scanned.
            object[] attributes = enumObj.GetType().GetField(enumObj.ToString()).GetCustomAttributes(false);

            foreach (Attribute attribute in attributes)
            {
                // The type must match exactly, so a subclass of the requested attribute type is
                // not returned.
                if (attribute.GetType() ==  typeObj)
                {
                    return attribute;
                }
            }

            return null;
        }
    }

    [ValueConversion(typeof(Enum), typeof(String))]
    class EnumDescriptionConverter : IValueConverter
    {
        object IValueConverter.Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Returns the Description text when present and the member name otherwise. Any
            // non-enum value is shown through its own ToString.
            if (value is Enum)
            {
                Enum enumObj = (Enum)value;
                object attr = ObjTools.GetObjectFromTypeAndEnum(typeof(DescriptionAttribute), enumObj);
                if (attr == null)
                    return enumObj.ToString();

                return (attr as DescriptionAttribute).Description;
            }

            return value.ToString();
        }

        public static object Convert(object value, Type targetType)
        {
            // Lets code reach the explicitly implemented interface method without a binding,
            // passing no parameter and no culture.
            return (new EnumDescriptionConverter() as IValueConverter).Convert(value, targetType, null, null);
        }

        object IValueConverter.ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // The conversion is one-way: reading text back always yields an empty string.
            return string.Empty;
        }
    }


    [AttributeUsage(AttributeTargets.Field)]
    class ImageSourceAttribute : Attribute
    {
        string path;

        public ImageSourceAttribute(string path)
        {
            this.path = path;
        }

        public object GetValue()
        {
            // Each call converts the stored path again and returns a new ImageSource.
            return new ImageSourceConverter().ConvertFromString(path);
        }
    }

    [AttributeUsage(AttributeTargets.Field)]
    class SampleSourceAttribute : Attribute
    {
        string path;

        public SampleSourceAttribute(string path)
        {
            this.path = path;
        }

        public object GetValue()
        {
            return new ImageSourceConverter().ConvertFromString(path);
        }
    }
}
