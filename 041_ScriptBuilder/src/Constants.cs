using System;

namespace ScriptBuilder
{
    static class Constants
    {
        /// <summary>
        /// The key for determining what action to perform. Possible values are: ADD, ADD_TO_NEW, ADD_TO_CURRENT, 
        /// </summary>
        public const String SB_ACTION_ARG_KEY = "ACTION";
        
        /// <summary>
        /// Decorates the app argument strings for working with components in a script.
        /// </summary>
        public const String SB_COMPONENT_ARG_KEY = "ADD_COMPONENT";

        /// <summary>
        /// Used to launch the service client upon identifying an ID.
        /// Also tells Script Builder to launch
        /// </summary>
        public const String SB_ACTION_ADD = "ADD";
        public const String SB_ACTION_ADD_TO_NEW = "ADD_TO_NEW";
        public const String SB_ACTION_ADD_TO_CURRENT = "ADD_TO_CURRENT";

        /// <summary>
        /// Tells Script Builder whether we start out with a script
        /// </summary>
        public const String SB_WORKSPACE_SERIALIZED_SCRIPT = "SB_WORKSPACE_SERIALIZED_SCRIPT";

        public const String SB_EDIT_SCRIPT_NAME = "EDIT_SCRIPT_NAME";

        /// <summary>
        /// Uniquely identifies an item in a script (not an underlying).  This sort of GUID stays the same for
        /// an item even if you move it to a different spot in the script.
        /// </summary>
        public const String SB_UPDATE_ITEM_ID = "UPDATE_ITEM_ID";

        public const String SB_GUID = "GUID";
        public const String SB_UPDATE_COMPONENT = "UPDATE_COMPONENT";
        public const String SB_ITEM_DESCRIPTION = "ITEM_DESCRIPTION";

        public const string SB_DOCUMENT_NAME = "DOCUMENT_NAME";
        public const string SB_ERROR = "ERROR_STRING";
        public const string SB_DONT_PICK_ROOT = "SBERROR_C_ROOT_SELECTED";

        /// <summary>
        /// An optional arg eg \append=true that causes the current component list to be disregarded
        /// durring the handling of the action.
        /// </summary>
        public const string SB_APPEND = "APPEND";

        //*****BEGIN FOCUS APP COMPONENT EXTENSIONS******

        /// <summary>
        /// Identifies a component metadata property that pertains to its support for certain focus app extentions.
        /// </summary>
        public const string SB_COMP_CHECK_DOCS = "ScriptDocumentExtensions";

        /// <summary>
        /// Identifies a component metadata property that pertains to its support for certain focus app extentions.
        /// </summary>
        public const string SB_COMP_CHECK_IGNORE_TICK = "ScriptIgnoreTickers";

        /// <summary>
        /// Identifies a component metadata property that pertains to its support for certain focus app extentions.
        /// </summary>
        public const string SB_COMP_CHECK_NO_EDIT = "ScriptNotEditable";

        //  ******END FOCUS APP COMPONENT EXTENSIONS******        
    }
    public delegate void ErrorHandler(string message, string caption = "");
    public delegate void DoneLoadingHandler();
    public delegate ConfirmationResponse DialogHandler(string prompt, string caption);
    public delegate bool IsActionSupportedDelegate(string componentName, string currentAction);
    public enum ConfirmationResponse { YES, NO, CANCEL }
}
