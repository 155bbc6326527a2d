/*
 * Lists the installed printers and reads each one's registry key under the local machine's print
 * settings to get its port. From the name and port text it decides whether the printer counts as a
 * PDF printer, an XPS printer, or neither. The two flags accumulate across printers, and the scan
 * stops once both are set. If registry access is denied, it falls back to a check on the name
 * alone, and any other exception returns (false, false).
 */
using System;
using System.Drawing.Printing;
using System.Linq;
using Microsoft.Win32;

namespace BelreVo.Utilities.Atlas
{
    /// <summary>
    /// Provides functionality to detect PDF and XPS printer installations.
    /// </summary>
    public static class PdfPrinterChecker
    {
        /// <summary>
        /// Checks whether PDF and XPS printers are installed on the current machine.
        /// </summary>
        /// <returns>A tuple indicating (isPdfPrinterInstalled, isXpsPrinterInstalled).</returns>
        public static (bool IsPdfPrinterInstalled, bool IsXpsPrinterInstalled) CheckPrinterInRegistry()
        {
            bool isPdfPrinterInstalled = false;
            bool isXpsPrinterInstalled = false;

            try
            {
                // Materializing the names once lets the empty check and the loop use the same
                // snapshot.
                var installedPrinterNames = PrinterSettings.InstalledPrinters.Cast<string>().ToList();

                if (!installedPrinterNames.Any())
                {
                    Log.Warn("No printers found in the system");
                    // Both flags are still false here, so this result equals the failure result.
                    return (isPdfPrinterInstalled, isXpsPrinterInstalled);
                }

                foreach (string printerName in installedPrinterNames)
                {
                    if (string.IsNullOrEmpty(printerName))
                        continue;

                    try
                    {
                        // The printer name goes into the subkey path unchanged. If the key is
                        // missing, OpenSubKey returns null and the printer is skipped with no
                        // fallback check.
                        using (RegistryKey key = Registry.LocalMachine.OpenSubKey(
                                   $@"SYSTEM\CurrentControlSet\Control\Print\Printers\{printerName}\"))
                        {
                            if (key == null)
                                continue;

                            // A missing Port value becomes an empty string, so the port tests
                            // below fail instead of throwing.
                            string printerPort = key.GetValue("Port")?.ToString() ?? string.Empty;

                            // Counts as PDF when the name starts with the built-in PDF printer
                            // prefix and has no "xps", or when the port starts with PORTPROMPT and
                            // the name contains "pdf", ignoring case. For example, "My PDF Writer"
                            // on "PORTPROMPT:" counts, but on "LPT1:" it does not.
                            if ((printerName.StartsWith("Microsoft Print To PDF:", StringComparison.OrdinalIgnoreCase) &&
                                 printerName.IndexOf("xps", StringComparison.OrdinalIgnoreCase) == -1) ||
                                (printerPort.StartsWith("PORTPROMPT", StringComparison.OrdinalIgnoreCase) &&
                                 printerName.IndexOf("pdf", StringComparison.OrdinalIgnoreCase) != -1))
                            {
                                isPdfPrinterInstalled = true;
                            }

                            // Counts as XPS when the name starts with either of two prefixes, the
                            // port contains "XPSPort", or the port contains PORTPROMPT anywhere
                            // and the name contains "xps". Unlike the PDF test, PORTPROMPT need
                            // not start the port.
                            if (printerName.StartsWith("Microsoft XPS Document Writer", StringComparison.OrdinalIgnoreCase) ||
                                printerName.StartsWith("XPSWriter", StringComparison.OrdinalIgnoreCase) ||
                                printerPort.IndexOf("XPSPort", StringComparison.OrdinalIgnoreCase) != -1 ||
                                (printerPort.IndexOf("PORTPROMPT", StringComparison.OrdinalIgnoreCase) != -1 &&
                                 printerName.IndexOf("xps", StringComparison.OrdinalIgnoreCase) != -1))
                            {
                                isXpsPrinterInstalled = true;
                            }
                        }
                    }
                    catch (System.Security.SecurityException ex)
                    {
                        // When the registry read is denied there is no port, so only a valid
                        // printer whose name contains "pdf" or "xps" in any case sets the matching
                        // flag.
                        Log.Warn($"Failed to access printer {printerName}: {ex.Message}");

                        try
                        {
                            var printerSettings = new PrinterSettings { PrinterName = printerName };
                            if (printerSettings.IsValid)
                            {
                                string lower = printerName.ToLowerInvariant();
                                isPdfPrinterInstalled |= lower.Contains("pdf");
                                isXpsPrinterInstalled |= lower.Contains("xps");
                            }
                        }
                        catch (Exception innerEx)
                        {
                            Log.Warn($"Failed to access printer {printerName}: {innerEx.Message}");
                            continue;
                        }
                    }

                    // This runs after each printer, fallback included, so once both kinds are
                    // found no more registry keys are opened.
                    if (isPdfPrinterInstalled && isXpsPrinterInstalled)
                        break;
                }

                return (isPdfPrinterInstalled, isXpsPrinterInstalled);
            }
            catch (Exception ex)
            {
                Log.Error($"Error checking printer installation: {ex.Message}");
                return (false, false);
            }
        }
    }
}
