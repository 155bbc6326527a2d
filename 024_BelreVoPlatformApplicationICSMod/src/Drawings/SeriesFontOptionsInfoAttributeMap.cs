/*
 * Holds a series' font family, size, color and text alignment and maps them to chart attributes.
 * Writing puts each property's string under every name in that property's attribute collection.
 * Reading looks only at each collection's master name and updates each property on its own. It
 * keeps the current value for any property that is missing or does not parse.
 */
namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using System.Globalization;
    using System.Linq;
    using System.Windows.Media;
    using ConfigurationOptions;
    using BelreVo.Interop.WelleDor;
    using Utilities;

    /// <summary>
    /// Immutable; the constructor requires a family and a color, while size and alignment are
    /// stored unchecked.
    /// </summary>
    public class SeriesFontOptionsInfo
    {
        private readonly FontFamily _fontFamily;
        private readonly double _fontSize;
        private readonly FontColor _fontColor;
        private readonly FCPosition _textAlignment;

        public FontFamily FontFamily { get { return _fontFamily; } }

        public double FontSize { get { return _fontSize; } }

        public FontColor FontColor { get { return _fontColor; } }

        public FCPosition TextAlignment { get { return _textAlignment; } }

        public SeriesFontOptionsInfo(FontFamily fontFamily, double fontSize, FontColor fontColor, FCPosition textAlignment)
        {
            Contract.Requires(fontFamily != null);
            Contract.Requires(fontColor != null);
            _fontFamily = fontFamily;
            _fontSize = fontSize;
            _fontColor = fontColor;
            _textAlignment = textAlignment;
        }

        /// <summary>
        /// Each null argument keeps the current field, so With(fontSize: 12) copies everything but
        /// the size.
        /// </summary>
        public SeriesFontOptionsInfo With(FontFamily fontFamily = null, double? fontSize = null, FontColor fontColor = null, FCPosition? textAlignment = null)
        {
            return new SeriesFontOptionsInfo(
                fontFamily ?? _fontFamily,
                fontSize ?? _fontSize,
                fontColor ?? _fontColor,
                textAlignment ?? _textAlignment);
        }
    }

    /// <summary>
    /// It has no access modifier, so the class is internal to its assembly.
    /// </summary>
    class SeriesFontOptionsInfoAttributeMap : ConfigurationOptionAttributeMap<SeriesFontOptionsInfo>
    {
        private readonly MasterSlaveAttributeNameCollection _fontFamilyAttributeNames;
        private readonly MasterSlaveAttributeNameCollection _fontColorAttributeNames;
        private readonly MasterSlaveAttributeNameCollection _fontSizeAttributeNames;
        private readonly MasterSlaveAttributeNameCollection _textAlignmentAttributeNames;

        public SeriesFontOptionsInfoAttributeMap(
            ConfigurationOption<SeriesFontOptionsInfo> defaultOption,
            ConfigurationOptionClassificationDescriptor classificationDescriptor,
            MasterSlaveAttributeNameCollection fontFamilyAttributeNames,
            MasterSlaveAttributeNameCollection fontColorAttributeNames,
            MasterSlaveAttributeNameCollection fontSizeAttributeNames,
            MasterSlaveAttributeNameCollection textAlignmentAttributeNames)
            : base(defaultOption, classificationDescriptor)
        {
            Contract.Requires(fontFamilyAttributeNames != null);
            Contract.Requires(fontColorAttributeNames != null);
            Contract.Requires(fontSizeAttributeNames != null);
            Contract.Requires(textAlignmentAttributeNames != null);
            _fontFamilyAttributeNames = fontFamilyAttributeNames;
            _fontColorAttributeNames = fontColorAttributeNames;
            _fontSizeAttributeNames = fontSizeAttributeNames;
            _textAlignmentAttributeNames = textAlignmentAttributeNames;
        }

        protected override IDictionary<string, string> GetAttributeKeyValueFromValueCore(SeriesFontOptionsInfo optionValue)
        {
            Dictionary<string, string> returnValues = new Dictionary<string, string>();

            // All four loops insert with Add, so a name shared by two collections throws on the
            // second insert.
            foreach(string fontFamilyAttribute in _fontFamilyAttributeNames ) { returnValues.Add(fontFamilyAttribute, optionValue.FontFamily.ToString()); }

            // The color is converted once and shared by every color name.
            string fontColorAttributeValue = optionValue.FontColor.Color.ColorToFdsChartAttributeValue().ToString("D");
            foreach (string fontColorAttribute in _fontColorAttributeNames) { returnValues.Add(fontColorAttribute, fontColorAttributeValue); }
            
            // The invariant culture keeps the decimal point, so 10.5 is written as "10.5" whatever
            // the current culture.
            foreach (string fontSizeAttribute in _fontSizeAttributeNames) { returnValues.Add(fontSizeAttribute, optionValue.FontSize.ToString(CultureInfo.InvariantCulture)); }

            // Alignment is written as its integer value, which Enum.TryParse accepts when the
            // value is read back.
            foreach (string textAlignmentAttribute in _textAlignmentAttributeNames) { returnValues.Add(textAlignmentAttribute, ((int)optionValue.TextAlignment).ToString("D")); }

            return returnValues;
        }

        /// <summary>
        /// currentOptionValue must not be null, since the result is always built through its With.
        /// </summary>
        protected override ConfigurationOption<SeriesFontOptionsInfo> GetConfigurationOptionCore(IDictionary<string, string> attributeKeyValues, SeriesFontOptionsInfo currentOptionValue)
        {
            FontFamily newFontFamily = null;
            string fontFamilyAttrVal;
            if (attributeKeyValues.TryGetValue(_fontFamilyAttributeNames.MasterAttributeName, out fontFamilyAttrVal))
            {
                // Any string found under the family name becomes a FontFamily.
                newFontFamily = new FontFamily(fontFamilyAttrVal);
            }

            double? newFontSize = null;
            string fontSizeAttrVal;
            if (attributeKeyValues.TryGetValue(_fontSizeAttributeNames.MasterAttributeName, out fontSizeAttrVal))
            {
                double fontSizeTest = fontSizeAttrVal.Convert<double>();
                // NA.Val from Convert means the size could not be read, so the current size stays.
                if (fontSizeTest != NA.Val)
                {
                    newFontSize = fontSizeTest;
                }
            }

            FontColor newFontColor = null;
            string fontColorAttrVal;
            if (attributeKeyValues.TryGetValue(_fontColorAttributeNames.MasterAttributeName, out fontColorAttrVal))
            {
                int fontColorAttrVal_uint = fontColorAttrVal.Convert<int>();
                if (fontColorAttrVal_uint != NA.Val)
                {
                    // A color read back is always created as an explicit color.
                    newFontColor = FontColor.CreateExplicitColor(fontColorAttrVal_uint.FdsChartAttributeValueToColor());
                }
            }

            FCPosition? newTextAlignment = null;
            string textAlignAttrVal;
            FCPosition textAlignValue_tmp;
            // Enum.TryParse accepts enum names as well as numbers, and a numeric string parses
            // even when it matches no defined member.
            if (attributeKeyValues.TryGetValue(_textAlignmentAttributeNames.MasterAttributeName, out textAlignAttrVal)
                && Enum.TryParse(textAlignAttrVal, out textAlignValue_tmp))
            {
                newTextAlignment = textAlignValue_tmp;
            }
            
            return new ConfigurationOption<SeriesFontOptionsInfo>(
                Descriptor,
                currentOptionValue.With(newFontFamily, newFontSize, newFontColor, newTextAlignment));
        }

        public override IEnumerable<string> GetMappedAttributeList()
        {
            // Union drops names shared between the four collections.
            return _fontFamilyAttributeNames.Union(_fontSizeAttributeNames).Union(_fontColorAttributeNames).Union(_textAlignmentAttributeNames);
        }
    }
}
