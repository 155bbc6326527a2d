/*
 * Collects Belrevo, HTTP and SOCKS credentials in a dialog, with each input box wrapped by a
 * Validator under a state key name. Load copies stored values into the boxes, then uses
 * "RequiredFields" to give matching fields a non-empty rule and "DisplayFields" to collapse
 * unlisted groups. OK and Cancel record the outcome and queue a close of the application, and its
 * Closing event then vetoes the close if OK was pressed and any entry fails validation. Save
 * writes every field back under the same keys, along with the DialogCanceled flag.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using BelreVo.Platform.ApplicationInterface;

namespace CredentialsDialog
{
    public partial class CredentialsControl : UserControl
    {
        /// <summary>
        /// Each key is the state name used by Load and Save, and also the text that is searched for
        /// in the RequiredFields value.
        /// </summary>
        private Dictionary<string,Validator> validators = new Dictionary<string,Validator>();
        private ComponentApplication TheApp;
        /// <summary>
        /// This starts as true, so a close that does not come from OK counts as canceled and skips
        /// validation.
        /// </summary>
        private bool canceled = true;

        public CredentialsControl(ComponentApplication app)
        {
            InitializeComponent();

            TheApp = app;
            // Every close attempt passes through OnRequestClose, including those queued by
            // CloseLater.
            app.Closing += OnRequestClose;

            SetupValidations();
            // Load repeats this after it reads the state.
            SetFocusToFirstVisibleField();
        }

        // connect text boxes to validator with simple to understand match names that map to the required fields
        private void SetupValidations()
        {
            validators.Add("BelrevoUsername", Validator.Create(belrevoUsernameBox));
            validators.Add("BelrevoPassword", Validator.Create(belrevoPasswordBox));
            validators.Add("BelrevoSerialNumber", Validator.Create(belrevoSerialBox));
            validators.Add("HttpUsername", Validator.Create(httpUsernameBox));
            validators.Add("HttpPassword", Validator.Create(httpPasswordBox));
            validators.Add("SocksUsername", Validator.Create(socksUsernameBox));
            validators.Add("SocksPassword", Validator.Create(socksPasswordBox));
        }

        // when we receive data from the launcher, update validations to include required fields (e.g. belrevo credentials)
        private void UpdateValidations(string requiredFields)
        {
            foreach (KeyValuePair<string, Validator> kvp in validators)
            {
                // This is a substring match. For example, "BelrevoUsername,HttpPassword" gives
                // NonEmpty to those two fields and clears the rules on the other five.
                if (requiredFields.Contains(kvp.Key))
                {
                    kvp.Value.SetRules(Validator.NonEmpty);
                }
                else
                {
                    // With no arguments the rule list is emptied, so an unlisted field always
                    // passes validation, even when it is empty.
                    kvp.Value.SetRules();
                }
            }
        }

        // these aren't guaranteed to be focusable
        // so just step through until something gets focus
        private void SetFocusToFirstVisibleField()
        {
            foreach (Validator v in validators.Values)
            {
                // SetFocusMaybe returns true only when the box's own Visibility is Visible, and
                // the loop stops at the first such box.
                if (v.SetFocusMaybe())
                {
                    break;
                }
            }
        }
        #region UI
        ////////// ALL UI ELEMENTS /////////
        // dialog buttons
        private void OnOk(object sender, RoutedEventArgs e)
        {
            // Setting this to false makes OnRequestClose validate the entries before it allows the
            // close.
            canceled = false;
            CloseLater();
        }
        private void OnCancel(object sender, RoutedEventArgs e)
        {
            canceled = true;
            CloseLater();
        }
        private void CloseLater()
        {
            Action doClose = () => { TheApp.Close(); };
            // The close is queued on the dispatcher, so it runs after the click handler returns.
            Dispatcher.CurrentDispatcher.BeginInvoke(doClose);
        }
        private void OnRequestClose(object sender, ClosingEventArgs args)
        {
            // if Cancel hasn't already been hit and this is shutting down then check the inputs
            if (canceled == false && ValidateEntries() == false)
            {
                // then if inputs are invalid cancel the attempt to close the dialog
                args.Cancel = true;
                // Resetting this means a later close that does not come from OK is treated as a
                // cancel, while pressing OK again sets it back to false.
                canceled = true;
            }
        }
        #endregion

        private bool ValidateEntries()
        {
            bool allValid = true;
            foreach (Validator v in validators.Values)
            {
                // Every validator runs, without stopping at the first failure, so each invalid
                // field gets its error marking. For example, the results true, false, true give
                // false.
                allValid = v.Validate() ? allValid : false;
            }
            return allValid;
        }

        public void Save(IApplicationState state)
        {
            foreach (KeyValuePair<string, Validator> kvp in validators)
            {
                // Field contents are written even when the dialog was canceled.
                state.Write(kvp.Key, kvp.Value.Read());
            }
            state.Write("DialogCanceled", canceled);
        }

        public void Load(IApplicationState state)
        {
            string value;

            foreach (KeyValuePair<string, Validator> kvp in validators)
            {
                // Fields that are missing from the state keep their current contents.
                if ( state.Read(kvp.Key, out value) )
                {
                    kvp.Value.Write(value);
                }
            }

            // handle additional fields
            if ( state.Read("RequiredFields", out value) )
            {
                // Rules are replaced on each Load rather than added to.
                UpdateValidations(value);
            }
            if (state.Read("DisplayFields", out value))
            {
                UpdateDisplay(value);
            }
            SetFocusToFirstVisibleField();
        }

        public void UpdateDisplay(string fields)
        {
            // Groups are only ever collapsed here and never shown again. For example,
            // "HttpCredentials" alone hides the Belrevo and SOCKS groups.
            if (fields.Contains("BelrevoCredentials") == false)
            {
                belrevoGroupBox.Visibility = Visibility.Collapsed;
            }
            if (fields.Contains("HttpCredentials") == false)
            {
                httpGroupBox.Visibility = Visibility.Collapsed;
            }
            if (fields.Contains("SocksCredentials") == false)
            {
                socksGroupBox.Visibility = Visibility.Collapsed;
            }
        }
    }
}
