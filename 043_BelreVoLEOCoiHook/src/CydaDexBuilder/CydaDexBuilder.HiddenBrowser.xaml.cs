#region Using Directives
using BelreVo.Interop.CoiDirector;
using BelreVo.Platform.Browser;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.CellRefPicker;
using BelreVo.Utilities.Office.Excel;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Excel = Microsoft.Office.Interop.Excel;
using Forms = System.Windows.Forms;
#endregion

namespace BelreVo.LEO.CoiHook.CydaDexBuilder {
    /// <summary>
    /// Interaction logic for CydaDexBuilder.xaml
    /// </summary>
    public partial class CydaDexBuilder : Utilities.Office.OfficeModalDialog {
    }
}
