/*
 * Holds only data: an id, a nominal flag and a list of identifiers, with no behaviour of its own.
 */
using BelreVo.QRLib.Data;
using BelreVo.QRLib.Report;
using BelreVo.QRLib.UI.Controls;
using System.Collections.Generic;
using System.Windows;

namespace QuickReportUI.ECONRPT
{
    class EconFormat
    {
        public string id { get; set; }
        public bool bIsNominal { get; set; }
        public List<Identifier> lsIdentifier { get; set; }
    }
}
