// The program's native Excel add-in (FDSXL32.XLL) that hosts LEO's =FDS worksheet functions, written
// from LEO's callers (043 CoiHandler.ProcessUdf): Excel loads it and registers its functions; Excel's
// calculation of a cell calls them. Each call posts LEO.UDF to the COI director (the BelreVo.CoiDirector
// of the Office process) with the function's NAME, its first argument as SYMBOL, the second as REQUEST
// and any further ones as PARAMETERS (an argument left empty is not set); LEO reads the cell as Excel's
// Caller, and the RESULT it sets becomes the cell's value; LEO's error value for a formula it has not
// calculated shows as the text #Calc, which LEO looks for in cells' values and arguments. Its command
// FDS_GET_XLL_VER (Excel's Run) answers the add-in's version: LEO, the =FDS whose requests LEO answers
// (the one 002 takes for LEO's).
// Its command FDS_REMOVE_CACHE posts LEO's macro REMOVECACHE (LEO.Macro), which removes the active
// workbook's =FDS cache, and answers its result (as 033's settings manager removes the cache).
using System;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using BelreVo.Interop.CoiDirector;
using BelreVo.Interop.CoiEvent;
using Excel = Microsoft.Office.Interop.Excel;

namespace BelreVo.Interop.OfficeInterop
{
    public static class FdsFunctions
    {
        /// <summary>The =FDS worksheet functions whose requests LEO answers (FDSR's result transposed).</summary>
        private static readonly string[] Names = { "FDS", "FDSR" };

        /// <summary>LEO's error value for a formula it has not calculated (its Constants.ErrvalCalc), and the text the cell shows for it.</summary>
        private const int NotCalculated = -2147007993;
        private const string NotCalculatedText = "#Calc";

        /// <summary>The add-in's version, as its command FDS_GET_XLL_VER answers it.</summary>
        private const string Version = "LEO";

        /// <summary>Registers the functions and the version command with Excel, as Excel's loading of the add-in does.</summary>
        public static void Register(Excel.ApplicationClass excel)
        {
            foreach (var name in Names)
                excel.RegisterFunction(name, arguments => Call(name, arguments));
            excel.RegisterFunction("FDS_GET_XLL_VER", arguments => Version);
            excel.RegisterFunction("FDS_REMOVE_CACHE", arguments => RemoveCache());
        }

        private static object RemoveCache()
        {
            var macro = new CoiEventImplClass { ActionID = "LEO.Macro" };
            macro.SetProperty("NAME", "REMOVECACHE");
            return Post(macro);
        }

        private static object Call(string name, object[] arguments)
        {
            var udf = new CoiEventImplClass { ActionID = "LEO.UDF" };
            udf.SetProperty("NAME", name);
            if (arguments.Length > 0 && arguments[0] != null)
                udf.SetProperty("SYMBOL", Convert.ToString(arguments[0], CultureInfo.InvariantCulture));
            if (arguments.Length > 1 && arguments[1] != null)
                udf.SetProperty("REQUEST", Convert.ToString(arguments[1], CultureInfo.InvariantCulture));
            if (arguments.Length > 2)
                udf.SetProperty("PARAMETERS", arguments.Skip(2).ToArray());
            var result = Post(udf);
            return result is ErrorWrapper error && error.ErrorCode == NotCalculated ? NotCalculatedText : result;
        }

        /// <summary>Posts the event to the COI director of the Office process and answers its RESULT.</summary>
        private static object Post(CoiEventImplClass coiEvent)
        {
            ((ICoiDirectorInternal)Microsoft.VisualBasic.Interaction.CreateObject("BelreVo.CoiDirector")).PostCoiEvent(coiEvent);
            return coiEvent.GetProperty("RESULT");
        }
    }
}
