/*
 * Gathers the shared values the OneNote plugin code reads: interop type names held as strings,
 * local enums with OneNote-style member names, the page XML namespace, and message texts for users
 * and logs. Nothing here runs. Every member is a compile-time constant or a nested enum, so
 * callers use them through the class name without creating an instance.
 */
namespace BelreVo.OneNote
{
    class Constants
    {
        /// <summary>
        /// These are full type names kept as text, not type references, so this class compiles
        /// without the interop assembly.
        /// </summary>
        public const string OneNoteWindows = "Microsoft.Office.Interop.OneNote.Windows";
        public const string OneNoteWindow = "Microsoft.Office.Interop.OneNote.Window";

        public const string OneNoteHierarchyScope = "Microsoft.Office.Interop.OneNote.HierarchyScope";

        public const string OneNoteXmlSchema = "Microsoft.Office.Interop.OneNote.XMLSchema";
        
        public const string OneNotePublishFormat = "Microsoft.Office.Interop.OneNote.PublishFormat";

        public const string OneNotePageInfo = "Microsoft.Office.Interop.OneNote.PageInfo";

        public const string OneNoteCreateFileType = "Microsoft.Office.Interop.OneNote.CreateFileType";

        public const string ProductName = "NorvoTro";

        /// <summary>
        /// Members have no explicit values, so each one equals its position from zero: cftNone is 0
        /// and cftSection is 3. Inserting or reordering members shifts the numbers callers pass on.
        /// </summary>
        public enum CreateFileType
        {
            cftNone,
            cftNotebook,
            cftFolder,
            cftSection
        };

        /// <summary>
        /// Declaration order alone sets the values, from hsSelf 0 to hsPages 4.
        /// </summary>
        public enum HierarchyScope
        {
            hsSelf,
            hsChildren,
            hsNotebooks,
            hsSections,
            hsPages
        };

        /// <summary>
        /// Async is 0 and Sync is 1.
        /// </summary>
        public enum IrnLaunchType
        {
            Async,
            Sync
        };

        /// <summary>
        /// GetIDFromDepthError names exactly these three depths.
        /// </summary>
        public enum OneNoteDepth
        {
            Notebook,
            Section,
            Page
        };

        /// <summary>
        /// The eight members run from piBasic 0 to piAll 7. Names such as piBinaryDataSelection
        /// read like combinations, but here they are plain sequential values, not bit flags.
        /// </summary>
        public enum PageInfo
        {
            piBasic,
            piBinaryData,
            piSelection,
            piBinaryDataSelection,
            piFileType,
            piBinaryDataFileType,
            piSelectionFileType,
            piAll
        };

        /// <summary>
        /// pfOneNote is 0 and pfOneNote2007 is 8. GetFormatExtensionError covers a format outside
        /// the supported set.
        /// </summary>
        public enum PublishFormat
        {
            pfOneNote,
            pfOneNotePackage,
            pfMHTML,
            pfPDF,
            pfXPS,
            pfWord,
            pfEMF,
            pfHTML,
            pfOneNote2007
        };

        //Define which version of OneNote schemas we want to interact against.
        public enum XMLSchema
        {
            /// <summary>
            /// xs2007 is 0, xs2010 is 1 and xs2013 is 2. The namespace constant below names the
            /// 2010 schema whichever value is chosen.
            /// </summary>
            xs2007,
            xs2010,
            xs2013
        };

        //Define the namespaces we want to interact 
        public const string OneNoteXmlNamespace = "http://schemas.microsoft.com/office/onenote/2010/onenote";

        /// <summary>
        /// Const strings are copied into each compiled caller, so after editing one, any other
        /// assembly that uses it must be rebuilt to see the change.
        /// </summary>
        public const string IRNStartupError = "Unable to open the detail form.";
        public const string AddLinkError = "Unable to add a link to the OneNote page.";
        public const string AddTextError = "Unable to copy text into the detail form.";
        public const string HeadlineNotesError = "Unable to launch Internal Research Notes in workstation.";
        public const string GetNameError = "The plugin was unable to get the name of your notebook.";
        public const string SecurityError = "User does not have permission to access the %TEMP% directory.";
        public const string AttachFileError = "Unable to attach file due to an error.";
        public const string FileDirectoryError = "File.ReadAllText() or Directory.CreateDirectory() causing an unhandled exception.";

        /// <summary>
        /// These end in a space, and RibbonLoadError in a colon and space, so any text placed after
        /// them stays separated.
        /// </summary>
        public const string GetIDFromDepthError = "A OneNoteDepth other than Notebook/Section/Page was used. ";
        public const string GetFormatExtensionError = "An unsupported publish format was used. ";
        public const string ComExceptionError = "COM exception trying to call RMS functions or OneNote object model. ";
        public const string XMLParsingError = "There is a load or parse error in the XML, document remains empty. ";
        public const string RibbonControlError = "An unhandled Ribbon Control ID was used in ProcessRibbonCommand.";
        public const string DefaultExceptionError = "Uncaught exception thrown from the OneNote plugin. Catching it so it doesn't leak over COM boundaries.";
        public const string ExceptionMsg = "There was an error with the OneNote plugin. Please contact your RMS Consultant.";
        public const string GetCustomUIError = "There was an error trying to load the ribbon. Please contact your RMS Consultant.";
        public const string RibbonLoadError = "GetCustomUI caught an unhandled exception: ";

        public const string AtlasProductValidityWarning = "AtlasProductValidity returned an error. Make sure you login to fetch the cache.";
        public const string OneNoteMethodError = "Unknown OneNote method name will lead to an ambiguous match without proper types.";

        /// <summary>
        /// The \n escape breaks this message onto two lines wherever it is displayed.
        /// </summary>
        public const string UnsupportedError = "This feature is not available with your current subscription.\nPlease contact RMS Support (support@rms-vendor.example) for additional information.";
        public const string TempFolderDeleteError = "There was an error while deleting the temporary folder.";

        /// <summary>
        /// These are warnings rather than errors. OneNoteWindowWarning describes a case where a
        /// message box may still appear, but behind other windows.
        /// </summary>
        public const string OneNoteWindowWarning = "Unable to get OneNote window. The message box may appear in the background.";
        public const string AddImageWarning = "Unable to attach the image to the detail form.";
        public const string AddEmbeddedAttachmentWarning = "Unable to attach the embedded attachments to the detail form.";
    }
}
