using System;
using System.IO;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using EvtaTra.Utilities;
using BelreVo.Interop.OnlineComponentsAPI;
using PdfiumViewer;

namespace BelreVo.SDM.Pdf.SdmPdfium
{
    public static class PdfiumUtilities
    {
        private static bool _isPdfiumDllLoaded;

        /// <summary>
        /// Load the default dll into memory, so that PdfViewer is available.
        /// </summary>
        [DllImport("kernel32.dll", EntryPoint = "LoadLibraryW", SetLastError = true, CharSet = CharSet.Unicode)]
        internal static extern IntPtr LoadLibrary(string file);

        /// <summary>
        /// Performs proper modulo operation for both positive and negative operands.
        /// </summary>
        /// <param name="amount">The dividend.</param>
        /// <param name="modulus">The divisor.</param>
        /// <returns>0 ≤ returnvalue ≤ modulus - 1</returns>
        /// <exception cref="DivideByZeroException">modulus is zero.</exception>
        public static int Modulo(int amount, int modulus)
        {
            // C# % keeps the sign of the dividend, so adding the modulus once lifts a negative
            // remainder into range before the final %. For example, Modulo(-1, 4): -1 % 4 = -1,
            // then -1 + 4 = 3, then 3 % 4 = 3.
            return ((amount % modulus) + modulus) % modulus;
        }


        /// <summary>
        /// Converts a PDF Rotation amount into a rotation enum (from pdfium)
        /// </summary>
        /// <param name="rotationCount">Amount to convert to rotation enum</param>
        /// <returns>PdfRotation object to pass to pdf renderers</returns>
        public static PdfRotation ToPdfRotation(int rotationCount)
        {
            // Any count of quarter turns wraps into 0..3, so -1, 3 and 7 all give the same
            // rotation.
            return (PdfRotation)Modulo(rotationCount, 4);
        }
        /// <summary>
        /// Ensure pdfium.dll is loaded. Behind the scenes this loads the PdfiumViewer dlls
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void EnsurePdfiumDllLoaded()
        {
            // Once either load path has succeeded, later calls return at once and do not load the
            // library again.
            if (_isPdfiumDllLoaded)
                return;

            try
            {
                if (!LoadPdfiumFromOnlineComponents())
                {
                    // The fallback looks for the file beside the calling assembly. NoInlining
                    // keeps this method as its own frame, so the caller is the true calling
                    // assembly.
                    var uri = new Uri(Assembly.GetCallingAssembly().CodeBase);
                    var assemblyDir = Path.GetDirectoryName(uri.LocalPath);
                    var pdfiumPath = Path.Combine(assemblyDir, "pdfium.dll");
                    // The flag is set only when the file exists and LoadLibrary returns a non-zero
                    // handle. Otherwise it stays false and the next call tries again.
                    if (File.Exists(pdfiumPath) && LoadLibrary(pdfiumPath) != IntPtr.Zero)
                    {
                        _isPdfiumDllLoaded = true;
                    }
                }
                else
                {
                    _isPdfiumDllLoaded = true;
                }
            }
            catch (Exception ex)
            {
                // Failures are logged and swallowed, so callers cannot assume the library is
                // loaded after this returns.
                Logger.LogError(ex);
            }
        }


        /// <summary>
        /// Tries to fetch pdfium.dll from OnlineComponents, returns true if succeeded
        /// </summary>
        /// <returns>
        /// True if pdfium.dll was succesfully loaded, false otherwise
        /// </returns>
        private static bool LoadPdfiumFromOnlineComponents()
        {
            try
            {
                var componentLoader = new ComponentLoaderClass();
                componentLoader.LoadComponent("{1039C71D-C339-4760-A334-A4A8F21866A3}", out var componentHandle);
                // A zero handle counts as failure and sends the caller to the local-file fallback.
                return componentHandle != IntPtr.Zero;
            }
            catch (Exception ex)
            {
                Logger.LogError("OnlineComponents failed to load pdfium.dll (component id " +
                    "{1039C71D-C339-4760-A334-A4A8F21866A3})", ex);
                return false;
            }
        }
    }
}
