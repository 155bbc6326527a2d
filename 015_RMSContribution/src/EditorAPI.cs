using System.Runtime.InteropServices;

namespace RMSContribution
{

    ///   Interface to the RTF Editor. Clients use this to interact with this plugin.
    [System.Runtime.InteropServices.ComVisible(true)]
    [Guid("5128A336-1A4C-4d20-A459-E893C2DDC5DF")]
    [InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)]
    public interface EditorAPI
    {
        /// Return version.
        string GetVersion();

        /// Send message to client.
        void Send(string message);

        /// Receive message from client.
        string Receive();

        /// Reset editor.
        void Clear();

        /// Clear.
        void ClearText();

        /// Get plain text (no markups).
        string GetPlainText();

        /// Get RTF (with markups).
        string GetRtfText();

        /// Set RTF.
        void SetRtfText(string rtfText);

        /// Save the content in a local file.
        void SaveToLocalFile(string localFile);

        ///   Controlls log level. This is a level thats controlls writing to log4j log
        ///   Valid values are: ERROR, INFO, DEBUG and WARN
        ///   These values are mapped to ERROR, INFO, DEBUG and WARN in log4j
        void SetLogLevel(string logLevel);

        ///   Set url for writing Log4j messages. If set, this controls the url for writing messages
        void SetLogToUrl(string url);

        /// Causes the editor, toolbar and scrollbars to be enabled.
        void Enable();

        /// Causes the editor, toolbar and scrollbars to be disabled.
        void Disable();

        /// <summary>
        /// Sets or clears read-only mode from a flag, unlike the Enable and Disable pair. This
        /// interface is dual, so COM clients bind to members by their position in the vtable as
        /// well as by dispatch id. Inserting, removing or reordering members here shifts every
        /// later slot and breaks hosts that were already compiled against this GUID. New members
        /// therefore go at the end, or the interface gets a new GUID. Parameter types must also
        /// stay COM-marshalable, as string, bool and int are here.
        /// </summary>
        void SetReadOnly(bool readOnly);

        ///   Experimental only, use Discourage use other API calls instead e.g (SetLogLevel)
        ///   Path is created as ~/Temp/RTFEditor.log
        ///   Experimental. Does not work in sso env.
        void EnableDebugMode();

        ///   Set the symbol name used internally by RMS server
        void SetSymbol(string symbol);

        ///   Paste text from a clipboard file or from an HTML file
        void PasteFromFile(string path, string format);

        ///   Paste text from apps like Word, Email etc
        void PasteFromClipboard();

        /// Max characters allowed in the editor
        int GetMaxCharacters();

        /// Set max characters allowed in the editor
        void SetMaxCharacters(int maxCharacters);

        /// Focus into the editor
        void Focus();

        /// Click the refresh button programmatically.
        void Refresh();

        /// Set dirty.
        void SetDirty(bool dirty);

        ///   IsDirty will be set to True whenever:
        ///   - New text is set programmatically by e.g. SetRtfText. This enables you to tell whether
        ///     the text is new or just being refreshed.
        ///   - You paste from other sources (Excel, Email etc.)
        ///   - You edit in the editor
        bool IsDirty();

        /// Set changed since last save status. This status is set when you open a contribution (unchanged), paste (changed) or edit.
        void SetHasChangedSinceLastSave(bool hasChangedSinceLastSave);

        /// Whether or not the content has been changed since the last save.
        bool HasChangedSinceLastSave();

        /// How many attachments does this content  have
        int CountAttachments();

        ///   Whether or not the content is empty
        bool IsEmpty();

        ///   Upon initialization of the Editor, clients can sekk to have content converted to RTF
        ///   Applies to RTF Editor only
        void DoHtmlConversion(bool htmlConversion);

        /// Add an attachment.
        void AddAttachment(string path);

        /// Contribution publish server to contribute to.
        void SetContributionMode(string host);

        /// Get the contribution host (Publish server).
        string GetContributionHost();

        /// Get the contribution Id.
        string GetContributionId();

        /// Set the contribution Id.
        void SetContributionId(string contributionId);

        /// Load a published contribution.
        void LoadContribution(string contributionId);

        /// Save contribution.
        void SaveContributionAsync();

        /// Returns save contribution progress.
        int GetSaveContributionProgress();

        /// Contribution auth. This will be used as Authorization header and in running scripts.
        void SetContributionAuth(string contributionAuth);

        ///   Delete the contribution's work directory.
        ///   Only call this after you have saved your contribution.
        void DeleteContributionWorkDir();

        /// Brings up a file select dialog.
        string SelectFile();

        ///   Brings up an alert dialog when the UI container is wpf. Otherwise, it will pop up a message window
        void Alert(string message);

        ///   Brings up a confirm dialog when the UI container is wpf. Otherwise, it will pop up a message window.
        bool Confirm(string message);

        /// Test connection with VSA server
        bool HasConnected();

        /// Deserializing a local file to string
        string LoadFileAndBase64Encode(string path);

    }
}
