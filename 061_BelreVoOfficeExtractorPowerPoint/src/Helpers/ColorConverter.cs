namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;

/// <summary>
/// Converts classic OLE/BGR COM color values into hex color strings.
/// </summary>
/// <remarks>
/// - Format: OLE/BGR, written as 0xBBGGRR (red in the low byte)
/// - Range: 0x000000 to 0xFFFFFF maps directly to 0-16,777,215
/// - Example: pure red is 0x0000FF → hex: #FF0000
/// </remarks>
public static class ColorConverter
{
    /// <summary>
    /// Converts OLE color (BGR format as produced by COM interop) to hex color string.
    /// </summary>
    /// <param name="oleColor">The OLE color value as returned by COM (0x000000 to 0xFFFFFF).</param>
    /// <returns>Hex color string in format #RRGGBB.</returns>
    public static string OleToHexColor(int oleColor)
    {
        // Negative values and anything above 0xFFFFFF are rejected before the byte extraction, so
        // the shifts never see extra high bits.
        if (!IsOleColorValid(oleColor))
        {
            throw new ArgumentOutOfRangeException(
                nameof(oleColor),
                $"Invalid OLE color value: {oleColor}. Expected a value in range 0x000000..0xFFFFFF.");
        }

        // Extract RGB from OLE color (BGR order)
        int red = oleColor & 0xFF;
        // Shift by 8 takes the middle byte as green; for 0x00FF00 this gives 0xFF and the result
        // #00FF00.
        int green = (oleColor >> 8) & 0xFF;
        // Blue sits in the high byte of BGR, so 0xFF0000 becomes #0000FF.
        int blue = (oleColor >> 16) & 0xFF;

        // Return hex representation
        return $"#{red:X2}{green:X2}{blue:X2}";
    }

    /// <summary>
    /// Determines whether a value matches the classic OLE/BGR COM color range.
    /// </summary>
    public static bool IsOleColorValid(int oleColor)
    {
        // Both bounds are inclusive: 0 and 0xFFFFFF are valid.
        return !(oleColor < 0 || oleColor > 0xFFFFFF);
    }
}
