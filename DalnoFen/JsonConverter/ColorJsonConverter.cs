/*
 * Converts a Color to and from a hex string for JSON. Writing gives #AARRGGBB, and reading accepts
 * #RRGGBB or #AARRGGBB, through the Convert overloads that the base converter calls.
 */
using DalnoFen.Models;
using System;
using System.Drawing;
using System.Globalization;

namespace DalnoFen.JsonConverter
{
    public class ColorJsonConverter : TypeChangeJsonConverter<Color, string>
    {
        protected override string Convert(Color value)
        {
            return ConvertColor(value);
        }

        protected override Color Convert(string value)
        {
            return ConvertString(value);
        }

        /// <summary>
        /// Parses exactly two hex digits into a value from 0 to 255; any other length, or a non-hex
        /// digit such as "G1", throws FormatException.
        /// </summary>
        private static int HexToInt(string hexValue)
        {
            if (hexValue.Length != 2)
                throw new FormatException($"Unable to convert '{hexValue}' to an Integer. Requires string length of 2.");
            if (!int.TryParse(hexValue, NumberStyles.HexNumber, null, out var readValue))
                throw new FormatException("Invalid hex number: " + hexValue);
            return readValue;
        }

        public static string ConvertColor(Color value)
        {
                // An empty color gives an empty string; otherwise each channel takes two uppercase
                // hex digits, so Color.FromArgb(255, 0, 128, 255) gives #FF0080FF.
                return value.IsEmpty
                    ? string.Empty
                    : $"#{value.A:X2}{value.R:X2}{value.G:X2}{value.B:X2}";
        }

        public static Color ConvertString(string value)
        {
            // Dispatches on length and never checks the first character; null or any other length
            // gives Color.Empty. For example, #80FF0000 reads as alpha 128, red 255, green 0 and
            // blue 0, while the seven-character form gets alpha 255.
            switch (value?.Length)
            {
                case 7:
                    {
                        var r = HexToInt(value.Substring(1, 2));
                        var g = HexToInt(value.Substring(3, 2));
                        var b = HexToInt(value.Substring(5, 2));
                        return Color.FromArgb(r, g, b);
                    }
                case 9:
                    {
                        var a = HexToInt(value.Substring(1, 2));
                        var r = HexToInt(value.Substring(3, 2));
                        var g = HexToInt(value.Substring(5, 2));
                        var b = HexToInt(value.Substring(7, 2));
                        return Color.FromArgb(a, r, g, b);
                    }
                default:
                    return Color.Empty;
            }
        }
    }
}
