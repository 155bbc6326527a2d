/*
 * Defines three fixed length units, pixels, inches and centimetres, and converts values between
 * them by way of pixels. Each unit stores how many of itself make one pixel. A conversion divides
 * by the source unit's factor to reach pixels, multiplies by the target unit's factor, and rounds
 * when the target is integral. The private constructor and static instances make these three the
 * only units, so callers can compare them by reference. The nested converter maps each unit to a
 * fixed JSON string and back to the same instance.
 */
using System;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Core {
    using System.Diagnostics.Contracts;
    using System.Collections.Generic;

    [JsonObject(MemberSerialization.OptIn)]
    [JsonConverter(typeof(Converter))]
    public sealed class LengthUnit {
        private class Converter : JsonConverter {
            private const string PixelsId = "Pixels";
            private const string InchesId = "Inches";
            private const string CentimetersId = "Centimeters";

            public override bool CanConvert(Type objectType) {
                return objectType == typeof(LengthUnit);
            }

            public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer) {
                // Returns the shared instances, so a deserialized unit is reference-equal to
                // LengthUnit.Pixels and the others; any other string, or a token that is not a
                // string, throws.
                switch (reader.Value as string) {
                    case PixelsId:
                        return LengthUnit.Pixels;
                    case InchesId:
                        return LengthUnit.Inches;
                    case CentimetersId:
                        return LengthUnit.Centimeters;
                    default:
                        throw new JsonSerializationException("Unsupported length unit: " + (reader.Value as string));
                }
            }

            public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer) {
                // This is a reference comparison because value is typed as object, so only the
                // three static instances are recognised.
                if (value == LengthUnit.Pixels) {
                    writer.WriteValue(PixelsId);
                    return;
                }
                if (value == LengthUnit.Inches) {
                    writer.WriteValue(InchesId);
                    return;
                }
                if (value == LengthUnit.Centimeters) {
                    writer.WriteValue(CentimetersId);
                    return;
                }
                throw new JsonSerializationException("Unsupported length unit: " + value);
            }
        }

        /// <summary>
        /// Inches per pixel, at 96 pixels to the inch; decimal holds 1/96 only to about 28 digits,
        /// so this value is inexact.
        /// </summary>
        private const decimal PixelsToInches = 1.0m / 96.0m;
        private const decimal InchesToCentimeters = 2.54m;

        private readonly string _label;
        private readonly string _description;
        private readonly bool _isIntegral; // If true, we enforce that lengths in this unit are integral; this is useful for pixel values.
        private readonly decimal _fromPixelsFactor; // To join pixels with centimeters, some unit must be considered a root; pixels serve this role.

        private static readonly LengthUnit _pixels = new LengthUnit(NumericResources.PixelsLabel, NumericResources.PixelsDescription, true, 1.0m);
        private static readonly LengthUnit _inches = new LengthUnit(NumericResources.InchesLabel, NumericResources.InchesDescription, false, PixelsToInches);
        /// <summary>
        /// Centimetres per pixel: 2.54 divided by 96.
        /// </summary>
        private static readonly LengthUnit _centimeters = new LengthUnit(NumericResources.CentimetersLabel, NumericResources.CentimetersDescription, false, PixelsToInches * InchesToCentimeters);

        public static IList<LengthUnit> All {
            get {
                Contract.Ensures(Contract.Result<IList<LengthUnit>>() != null);
                // Builds a new array on each call, so changing an element of it affects only that
                // caller's copy.
                return new[] { Pixels, Inches, Centimeters };
            }
        }

        public static LengthUnit Pixels {
            get {
                Contract.Ensures(Contract.Result<LengthUnit>() != null);
                return _pixels;
            }
        }

        public static LengthUnit Inches {
            get {
                Contract.Ensures(Contract.Result<LengthUnit>() != null);
                return _inches;
            }
        }

        public static LengthUnit Centimeters {
            get {
                Contract.Ensures(Contract.Result<LengthUnit>() != null);
                return _centimeters;
            }
        }

        public string Label {
            get {
                Contract.Ensures(Contract.Result<string>() != null);
                return _label;
            }
        }

        public string Description {
            get {
                Contract.Ensures(Contract.Result<string>() != null);
                return _description;
            }
        }

        public bool IsIntegral {
            get {
                return _isIntegral;
            }
        }


        private LengthUnit(string label, string description, bool isIntegral, decimal fromPixelsFactor) {
            Contract.Requires(label != null);
            Contract.Requires(description != null);

            _label = label;
            _description = description;
            _isIntegral = isIntegral;
            _fromPixelsFactor = fromPixelsFactor;
        }

        public decimal ConvertFrom(decimal value, LengthUnit sourceUnit) {
            Contract.Requires(sourceUnit != null);
            Contract.Requires(value >= 0.0m);
            Contract.Ensures(Contract.Result<decimal>() >= 0.0m);

            // Example: 1 inch to pixels is 1 / (1/96) * 1. Because 1/96 is stored inexactly, this
            // comes out just below 96, and rounding in the pixel unit gives 96. Targets that are
            // not integral keep that small error.
            decimal result = (value / sourceUnit._fromPixelsFactor) * _fromPixelsFactor;
            if (_isIntegral) {
                // Math.Round rounds halves to even by default, so 2.5 pixels becomes 2 and 3.5
                // becomes 4.
                result = Math.Round(result);
            }
            return result;
        }

        public decimal ConvertTo(decimal value, LengthUnit targetUnit) {
            Contract.Requires(targetUnit != null);
            Contract.Requires(value >= 0.0m);
            Contract.Ensures(Contract.Result<decimal>() >= 0.0m);

            // Delegates to the target unit so that the target's rounding rule applies in both
            // directions.
            decimal result = targetUnit.ConvertFrom(value, this);

            return result;
        }

        public override string ToString() {
            Contract.Ensures(Contract.Result<string>() != null);
            // The description comes from resources, read with the resource culture in effect when
            // the static instances were created.
            return "{" + Description + "}";
        }

    }

}
