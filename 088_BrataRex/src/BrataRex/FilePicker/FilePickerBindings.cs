namespace BrataRex.FilePicker
{
    public static class FilePickerBindings
    {
        /// <summary>
        /// The JavaScript namespace under which the events and functions below are registered.
        /// </summary>
        public const string FilePickerBindingsNamespace = "FilePickerBindings";

        /// <summary>
        /// I.e. - window.BrowserJavascriptRegistration.TriggerJSEvent("OnPick", "FilePickerBindings", 0, []);
        /// </summary>
        public const string OnPick = nameof(OnPick);

        /// <summary>
        /// I.e. - window.BrowserJavascriptRegistration.TriggerJSEvent("OnCancel", "FilePickerBindings", 0, []);
        /// </summary>
        public const string OnCancel = nameof(OnCancel);

        /// <summary>
        /// I.e. - window.BrowserJavascriptRegistration.TriggerJSEvent("OnFatalError", "FilePickerBindings", 0, []);
        /// </summary>
        public const string OnFatalError = nameof(OnFatalError);

        /// <summary>
        /// I.e. - await window.FilePickerBindings.GetPickerInputOptions();
        /// </summary>
        public const string GetPickerInputOptions = nameof(GetPickerInputOptions);

        /// <summary>
        /// I.e. - await window.FilePickerBindings.GetAccessToken();
        /// </summary>
        public const string GetAccessToken = nameof(GetAccessToken);
    }
}
