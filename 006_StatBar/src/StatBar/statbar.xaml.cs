/*
 * Starts a WPF app that shows a formula sidebar only when launched with a recognised flag. The
 * sidebar window hosts a WidgetController over its named controls and toggles it between FQL and
 * Screening modes. When the push button is clicked, the window turns the controller's formulas and
 * identifiers into two strings nested with control-character separators. It then passes them to
 * KratosCommunication.UpdateSidebarOutput. A static one-second timer debounces the button. The
 * controller is disposed when the window closes.
 */
using System;
using System.ComponentModel;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using BelreVo.TaskPane.Widgets;
using System.Collections.Generic;

using KratosCommunication;

namespace StatBar
{
    /// <summary>
    /// Interaction logic for App.xaml
    /// </summary>
    public partial class App : Application
    {
        /// <summary>
        /// Set to 1 by the "doSidebah1" argument and read by the StatBarMain constructor to turn on
        /// identifier types.
        /// </summary>
        public static int kratosVersion = 0;

        private void App_Startup(object sender, StartupEventArgs e)
        {
            bool doSidebah = false;
            for (int i = 0; i != e.Args.Length; ++i)
            {
                // Any matching argument enables the sidebar; a later plain "doSidebah" does not
                // reset the version.
                if (e.Args[i] == "doSidebah") { doSidebah = true; }
                else if (e.Args[i] == "doSidebah1") { doSidebah = true; kratosVersion = 1; }
            }

            // Without either flag the application shuts down at startup.
            if (!doSidebah) { Current.Shutdown(); }
        }
    }

    /// <summary>
    /// Interaction logic for StatBar.xaml.
    /// </summary>
    public partial class StatBarMain : Window
    {
        /// <summary>
        /// Control characters 28 down to 25, distinct from the 29 to 31 used to frame messages.
        /// VECTOR_SEP separates list items, BIG_SEP separates FQL codes, MED_SEP separates
        /// arguments, and SMALL_SEP separates an argument's parts.
        /// </summary>
        public static String BIG_SEP = (new char[1] { (char)28 })[0].ToString();
        public static String MED_SEP = (new char[1] { (char)27 })[0].ToString();
        public static String SMALL_SEP = (new char[1] { (char)26 })[0].ToString();
        public static String VECTOR_SEP = (new char[1] { (char)25 })[0].ToString();

        private readonly WidgetController _controller;
        /// <summary>
        /// Mirrors the controller's mode; it starts true to match the SetMode(Fql) call in the
        /// constructor.
        /// </summary>
        private bool _inFQLMode = true;
        /// <summary>
        /// Static, so the debounce state is shared by all windows; false for about a second after
        /// each push.
        /// </summary>
        private static bool _clickAcceptable;
        private static Timer _timer = null;
        /// <summary>
        /// When true, each identifier is sent as its type parts followed by its symbol.
        /// </summary>
        public bool addingIdentifiers = false;

        /// <summary>
        /// Constructor initializes all of the WPF components.
        /// </summary>
        public StatBarMain()
        {
            try
            {
                InitializeComponent();
                _clickAcceptable = true;
                var options = new Options { IsRealTimeLibraryAlwaysEnabled = false, IsTypeIncludedWithIdentifiers = true };
                _controller = new WidgetController(this, IdentifierList, FormulaList, FormulaArguments, FormulaWorkspace, FormulaInformation, options);
                _controller.SetMode(WidgetController.Mode.Fql);

                FormulaPusher.Click += FormulaPusher_Click;
                FQLScreeningSwitch.Click += FQLScreeningSwitch_Click;
                Closing += StatBar_Closing;

                if (StatBar.App.kratosVersion > 0) { addingIdentifiers = true; }
            }
            catch (System.ApplicationException e)
            {
                // Only ApplicationException is caught; the controller is disposed if it was
                // created before the failure.
                MessageBox.Show("Unable to load Sidebar, please try again. Error : " + e.Message);
                if (_controller != null) { _controller.Dispose(); }
            }
        }

#region Event Handlers
        /// <summary>
        /// Takes the output from the fql_sidebar, breaks it up into Identifiers, FQLIDs and Formula Name Arguments, and sends them over to the listener.
        /// </summary>
        /// <param name="sender"> </param>
        /// <param name="e"> </param>
        private void FormulaPusher_Click(object sender, RoutedEventArgs e)
        {
            // Clicks arriving while the debounce timer is pending are ignored.
            if (!_clickAcceptable) { return; }

            DisableInsertButton();
                        
            Output Results = _controller.GetOutput();
            
            List<Output.Formula> Formulas = Results.Formulas;
            List<Output.Identifier> Identifiers = Results.Identifiers;

            String sep = VECTOR_SEP;

            String myFormulaString = String.Empty;
            String myIdentifierString = String.Empty;

            // An empty list becomes a single separator, so the field is never empty; otherwise
            // every item is preceded by a separator.
            if (Formulas.Count == 0) { myFormulaString = sep; }
            else
            {
                for (int i = 0; i < Formulas.Count; i++)
                {
                    String fqlFormulaString = Formulas[i].FullOutput;
                    
                    List<Output.FqlCode> FqlCodes = Formulas[i].FqlCodes;
                    for (int j = 0; j < FqlCodes.Count; j++)
                    {
                        // Example: full output "X" with code "C" having argument L/O/D gives X,
                        // BIG, C, MED, L, SMALL, O, SMALL, D.
                        fqlFormulaString += BIG_SEP; fqlFormulaString += FqlCodes[j].Name;

                        List<Output.Argument> Arguments = FqlCodes[j].Arguments;
                        for (int k = 0; k < Arguments.Count; k++)
                        {
                            fqlFormulaString += MED_SEP;
                            fqlFormulaString += Arguments[k].Label;
                            fqlFormulaString += SMALL_SEP;
                            fqlFormulaString += Arguments[k].OutputValue;
                            fqlFormulaString += SMALL_SEP;
                            fqlFormulaString += Arguments[k].DisplayValue;
                        }
                    }

                    myFormulaString += sep; myFormulaString += fqlFormulaString;
                }
            }

            if (Identifiers.Count == 0) { myIdentifierString = sep; }
            else
            {
                for (int i = 0; i < Identifiers.Count; i++)
                {
                    myIdentifierString += sep;
                    if (addingIdentifiers)
                    {
                        // Each "|" in the type becomes BIG_SEP, so type "a|b" with symbol "S"
                        // gives VECTOR, a, BIG, b, BIG, S.
                        String idType = Identifiers[i].Type; idType = idType.Replace("|", BIG_SEP);
                        myIdentifierString += idType; myIdentifierString += BIG_SEP;
                    }
                    myIdentifierString += Identifiers[i].Symbol;
                }
            }

            KratosCommunication.KratosCommunication.UpdateSidebarOutput(_inFQLMode, myIdentifierString, myFormulaString);
        }
        
        private static void EnableInsertButton(object state)
        {
            // Runs on a thread-pool thread; disposing here stops the periodic timer after its
            // first firing.
            if (_timer != null) { _timer.Dispose(); _timer = null; }
            _clickAcceptable = true; 
        }
        private static void DisableInsertButton()
        {
            if (_timer != null) { _timer.Dispose(); _timer = null; }
            // First firing after 1000 ms re-enables clicks; any earlier timer is disposed first,
            // restarting the wait.
            _timer = new Timer(EnableInsertButton, null, 1000, 1000);
            _clickAcceptable = false;
        }

        /// <summary>
        /// Switches between FQL and Screening mode.
        /// </summary>
        /// <param name="sender"> </param>
        /// <param name="e"> </param>
        private void FQLScreeningSwitch_Click(object sender, RoutedEventArgs e)
        {
            // Header text, button text, controller mode and _inFQLMode are switched together so
            // they stay consistent.
            if (_inFQLMode)
            {
                FormulaLookupHeader.Content = " Formula Lookup (Screening Codes)";
                FQLScreeningSwitch.Content = "To FQL Mode";
                _controller.SetMode(WidgetController.Mode.Screening);
                _inFQLMode = false;
            }
            else
            {
                FormulaLookupHeader.Content = " Formula Lookup (FQL Codes)";
                FQLScreeningSwitch.Content = "To Screening Mode";
                _controller.SetMode(WidgetController.Mode.Fql);
                _inFQLMode = true;
            }
        }

        /// <summary>
        /// Disposing of the controller when the window closes.
        /// </summary>
        /// <param name="sender"> The object that initiated the event </param>
        /// <param name="e">      The event info</param>
        private void StatBar_Closing(object sender, CancelEventArgs e)
        {
            // Throws if the constructor failed before _controller was assigned.
            _controller.Dispose();
        }
#endregion
    }
}
