using System;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Application.BatchingDialog
{
    /// These methods help interpret the settings in the batching dialog.
    public static class BatchingEnumExtensions
    {

        /// Determines if the given member of the BatchingHeaderFooter enum is available to the Header
        public static bool AvailableForHeader(this BatchingHeaderFooterOptions opt)
        {
            // Source is the only option kept out of the header; the footer accepts every option.
            return opt != BatchingHeaderFooterOptions.Source;
        }

        /// Determines if the given member of the BatchingHeaderFooter enum is available to the footer.
        public static bool AvailableForFooter(this BatchingHeaderFooterOptions opt)
        {
            return true;
        }

        /// Gets the string value from the enum.
        public static string GetBatchedString(this BatchingHeaderFooterOptions opt)
        {
            switch (opt)
            {
                case BatchingHeaderFooterOptions.Blank:
                    return String.Empty;

                case BatchingHeaderFooterOptions.Date:
                    // Date and PageNumber return field codes such as &d and &p, presumably to be
                    // expanded by whatever consumes the text.
                    return "&d";

                case BatchingHeaderFooterOptions.Source:
                    return "Copyright © BelreVo Research Systems Inc.";

                case BatchingHeaderFooterOptions.PageNumber:
                    return "Page &p";
            }

            // Reached for any enum member not listed above, including members added later.
            throw new NotImplementedException();
        }

        /// Gets the enum value based on the string.
        public static BatchingHeaderFooterOptions StringToHeaderFooterOpt(this string val)
        {
            // Reverse lookup by comparing each member's batched string; unknown text and the empty
            // string both give Blank.
            foreach (var enumVal in (typeof(BatchingHeaderFooterOptions)).EnumAsEnumerable<BatchingHeaderFooterOptions>())
                if (GetBatchedString(enumVal) == val)
                    return enumVal;

            return BatchingHeaderFooterOptions.Blank;
        }
    }
}
