namespace ScriptBuilder.ComponentLibrary
{
    /// <summary>
    /// Strings and some methods to be used with the Application Interface properties
    /// </summary>
    public sealed class Properties
    {
        public const string CLSID = "CLSID";
        public const string HEIGHT = "HEIGHT";
        public const string WIDTH = "WIDTH";
        public const string TOOLBAR_HIDDEN = "ToolBarHidden";
        public const string COLLAPSE_STATE = "CollapseState";

        /// <summary>
        /// Hide default constructor
        /// </summary>
        private Properties()
        {
        }

        /// <summary>
        /// The list of states that can be applied to the Collapsing FFE component
        /// </summary>
        public sealed class CollapseState
        {
            public enum State
            {
                CAPTION_AND_SCROLL = -1,

                NO_CAPTION_NO_SCROLL = 0,

                SCROLL_ONLY = 1,

                CAPTION_ONLY = 2
            }        

            /// <summary>
            /// Hide default constructor
            /// </summary>
            private CollapseState()
            {
            }

            /// <summary>
            /// Determines if the state of the Collapsing FFE has a scroll bar
            /// </summary>
            /// <param name="state"></param>
            /// <returns>True if has a scroll bar, false otherwise</returns>
            public static bool HasScroll(State state)
            {
                return (state == State.CAPTION_AND_SCROLL || state == State.SCROLL_ONLY);
            }

            /// <summary>
            /// Determines if the state of the Collapsing FFE has a caption bar
            /// </summary>
            /// <param name="state"></param>
            /// <returns>True if has a caption bar, false otherwise</returns>
            public static bool HasCaption(State state)
            {
                return (state == State.CAPTION_AND_SCROLL || state == State.CAPTION_ONLY);
            }
        }
    }
}
