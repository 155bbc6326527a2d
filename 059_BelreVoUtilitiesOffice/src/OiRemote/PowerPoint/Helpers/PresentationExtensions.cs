using System;
using System.Security.Cryptography;
using System.Text;

namespace BelreVo.Utilities.Office.OiRemote.PowerPoint.Helpers
{
    /// <summary>
    /// Provides helper extensions for safely reading information from PowerPoint 
    /// presentations that must treat missing or invalid state as nullable rather than
    /// exceptional.
    /// </summary>
    public static class PresentationExtensions
    {
        /// <summary>
        /// Returns the active slide associated with the current application instance.
        /// </summary>
        /// <param name="presentation">The target presentation</param>
        /// <returns>The active slide from the target presentation, or <c>null</c> if the active slide cannot be retrieved.</returns>
        public static Microsoft.Office.Interop.PowerPoint.Slide GetActiveSlideOrNull(this Microsoft.Office.Interop.PowerPoint.Presentation presentation)
        {
            try
            {
                // Window collections are 1-based. Index 1 throws when the presentation has no
                // window, and that case is caught below and gives null.
                return presentation.Windows[1]?.View?.Slide;
            }
            catch (Exception e)
            {
                OfficeLogger.Error("Failed to retrieve the active slide from the presentation.", e);
                return null;
            }
        }

        /// <summary>
        /// Attempts to retrieve a document property value by property name, governed by the specified
        /// <typeparamref name="T"/>.
        /// </summary>
        /// <typeparam name="T">The expected property type with which to resolve the returned value.</typeparam>
        /// <param name="presentation">The target presentation.</param>
        /// <param name="propertyName">Name of the built-in property.</param>
        /// <param name="value">Raw value assigned to the built-in property.</param>
        /// <returns><c>true</c> if the property exists and was retrieved, <c>false</c> otherwise.</returns>
        public static bool TryGetBuiltInPropertyValue<T>(
            this Microsoft.Office.Interop.PowerPoint.Presentation presentation,
            string propertyName, out T value)
        {
            value = default(T);

            try
            {
                dynamic builtInProperties = presentation.BuiltInDocumentProperties;
                // The indexer throws for an unknown name, so that case ends in the catch block;
                // the null check covers a property that exists but comes back empty.
                dynamic builtInProperty = builtInProperties[propertyName];
                if (builtInProperty == null)
                {
                    return false;
                }

                object rawValue = builtInProperty.Value;
                // A value of another type returns false without converting; for example, a date
                // property read as string fails.
                if (rawValue is T)
                {
                    value = (T)rawValue;
                    return true;
                }

                return false;
            }
            catch (Exception e)
            {
                OfficeLogger.Error("Failed to retrieve built-in property '" + propertyName + "' from presentation.", e);
                return false;
            }
        }

        /// <summary>
        /// Computes a stable author hash from the presentation author built-in property.
        /// </summary>
        /// <param name="presentation">The target presentation.</param>
        /// <returns>
        /// A lowercase SHA-256-derived hexadecimal string representing the presentation author;
        /// <c>null</c> if the author is unavailable.
        /// </returns>
        public static string GetAuthorHash(this Microsoft.Office.Interop.PowerPoint.Presentation presentation)
        {
            string author;

            // Blank or whitespace-only authors give null instead of hashing an empty string.
            if (!TryGetBuiltInPropertyValue<string>(presentation, "Author", out author) ||
                string.IsNullOrWhiteSpace(author))
            {
                return null;
            }

            using (SHA256 sha256 = SHA256.Create())
            {
                // Trimming makes " Ann " and "Ann" give the same hash, while case differences
                // still give different hashes.
                byte[] bytes = Encoding.UTF8.GetBytes(author.Trim());
                // Same truncation as the presentation id: 8 bytes, 16 lowercase hex characters.
                return BitConverter.ToString(sha256.ComputeHash(bytes), 0, 8).Replace("-", "").ToLower();
            }
        }
    }
}
