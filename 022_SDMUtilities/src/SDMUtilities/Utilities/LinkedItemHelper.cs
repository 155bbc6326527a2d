/*
 * Helpers for linked item pieces: a flat list of a piece's properties, and a warning about
 * exporting context links as comments that is shown until it is switched off.
 */
using BrataRex;
using DMInterfaces;
using EvtaTra.Utilities;
using SDMUtilities.Properties;
using System;
using System.Collections.Generic;
using System.Windows;

namespace SDMUtilities.Utilities
{
    public static class LinkedItemHelper
    {
        /// <summary>
        /// Returns thirteen values in a fixed order. Only the source file full name is changed: it
        /// goes through MaskFdsDocumentUrlIfNecessary and takes sixth place.
        /// </summary>
        public static List<string> GetPropertyList(this ILinkedItemPiece piece)
        {
            var documentUrl = DocumentHelper.MaskFdsDocumentUrlIfNecessary(piece.SourceFileFullName);
            return new List<string>
            {
                piece.LinkClass,
                piece.PieceValue,
                piece.FullItemText,
                piece.FullAddress,
                piece.SourceFileName,
                documentUrl,
                piece.SourceContext,
                piece.Created,
                piece.Updated,
                piece.SheetName,
                piece.CellAddress,
                piece.CellCol,
                piece.CellRow
            };
        }

        public static void ShowContextToCommentWarningIfNecessary(XLinkSettings xLinkSettings, IntPtr parentWindowHwnd)
        {
            try
            {
                // Once this setting is false, the warning is no longer shown.
                if (!xLinkSettings.ShouldShowExportContextLinkAsCommentWarning)
                {
                    return;
                }

                // The lambda given to the dialog clears the setting, and that stops later calls
                // from showing the warning.
                DoNotShowAgainMessageBox.ShowDialog(Resource.CommentsExportStaticWarningMessage,
                    Resource.DefaultDialogTitle,
                    () => xLinkSettings.ShouldShowExportContextLinkAsCommentWarning = false,
                    MessageBoxButton.OK,
                    parentWindowHwnd);
            }
            catch (Exception ex)
            {
                // Errors are logged and swallowed, so a failed warning never interrupts the
                // caller.
                Logger.LogError(ex);
            }
        }

        public static void ShowContextToCommentWarningIfNecessary(XLinkSettings xLinkSettings)
        {
            // IntPtr.Zero gives the dialog no owner window handle.
            ShowContextToCommentWarningIfNecessary(xLinkSettings, IntPtr.Zero);
        }
    }
}
