/*
 * Non-modal OK or OK/Cancel prompt. The static ShowDialog builds and shows it, then returns at
 * once; the actions run later from the buttons or on close. Its buttons are added as
 * ButtonDataModel entries in RightControlModelsSource. A button click sets a flag and closes the
 * window, then runs its own action. Closing any other way runs the cancel action from the Closed
 * handler.
 */
using BrataRex.DynamicControlBar;
using EvtaTra.Utilities;
using System;
using System.Diagnostics;

namespace BrataRex
{
    public partial class PromptForUserAction
    {
        public enum SupportedButtonStyles
        {
            OK,
            OKCancel
        }

        /// <summary>
        /// Uses Show, not a modal dialog. A zero parent handle falls back to this process's main
        /// window. Construction errors are logged, not thrown.
        /// </summary>
        public static void ShowDialog(string title,
            string message,
            IntPtr parentHandle,
            Action okAction = null,
            Action cancelAction = null,
            SupportedButtonStyles style = SupportedButtonStyles.OKCancel)
        {
            try
            {
                if (parentHandle == IntPtr.Zero)
                {
                    parentHandle = Process.GetCurrentProcess().MainWindowHandle;
                }

                new PromptForUserAction(title, message, parentHandle, okAction, cancelAction, style)
                    .Show();
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to show non-modal dialog", e);
            }
        }

        public string WindowTitle { get; private set; }

        public string DisplayMessage { get; private set; }

        private PromptForUserAction(string title,
            string message,
            IntPtr parentHandle,
            Action okAction,
            Action cancelAction,
            SupportedButtonStyles style) : base(parentHandle)
        {
            // An undefined value cast to the enum, such as (SupportedButtonStyles)5, is rejected
            // here.
            if (!Enum.IsDefined(typeof(SupportedButtonStyles), style))
            {
                throw new NotSupportedException("Specifed button style is not yet supported");
            }

            // OK-only prompts may have no cancel action; closing them without a click then does
            // nothing.
            if (style == SupportedButtonStyles.OKCancel && cancelAction == null)
            {
                throw new ArgumentException("Cancel action must be specified for OKCancel dialogs");
            }

            DataContext = this;
            Title = title;
            DisplayMessage = message;
            _okAction = okAction;
            _cancelAction = cancelAction;

            // hook up closed action
            Closed += OnWindowClosed;

            // The Closed handler is attached before the XAML loads; buttons are added after, then
            // the element name is fixed.
            InitializeComponent();
            AddControlModels(style);

            Name = "QAwndPromptForUserAction";
        }

        protected override bool ShowMinimizeMaximize => false;

        private void OnWindowClosed(object sender, EventArgs e)
        {
            Closed -= OnWindowClosed;
            if (!_closedFromDynamicButton)
            {
                _cancelAction?.Invoke();
            }
        }
        
        /// <summary>
        /// Both models are always built, but only the chosen style's ones are added, OK before
        /// Cancel.
        /// </summary>
        private void AddControlModels(SupportedButtonStyles style)
        {
            var okController = new ButtonDataModel("QAbtnOk",
                "OK",
                new DMUtilities.RelayCommand(_ => QAbtnOk_Click()),
                isDefault: true,
                isCancel: false);

            var cancelController = new ButtonDataModel("QAbtnCancel",
                "Cancel",
                new DMUtilities.RelayCommand(_ => QAbtnCancel_Click()),
                isDefault: false,
                isCancel: true);

            switch (style)
            {
                case SupportedButtonStyles.OK:
                    RightControlModelsSource.Add(okController);
                    break;
                case SupportedButtonStyles.OKCancel:
                    RightControlModelsSource.Add(okController);
                    RightControlModelsSource.Add(cancelController);
                    break;
                default:
                    throw new ArgumentOutOfRangeException(nameof(style), $"{style} is not supported");
            }
        }

        /// <summary>
        /// The flag is set before Close so the Closed handler skips the cancel action; the OK
        /// action runs afterwards.
        /// </summary>
        private void QAbtnOk_Click()
        {
            try
            {
                _closedFromDynamicButton = true;
                Close();

                _okAction?.Invoke();
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        private void QAbtnCancel_Click()
        {
            try
            {
                _closedFromDynamicButton = true;
                Close();

                _cancelAction?.Invoke();
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        #region private instance fields

        private readonly Action _okAction;
        private readonly Action _cancelAction;

        private bool _closedFromDynamicButton;

        #endregion
    }
}
