using System; // IntPtr
using System.Text;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Utilities.Office.Outlook
{
    /// <summary>
    /// 
    ///  This class is designed to work with Microsoft Office Outlook 2007 Legacy UI only
    ///
    ///  It detects various user interface components of interest in Outlook 2007 and returns
    ///  the window handles that represent them
    /// </summary>
    public class OutlookWindowDetector
    {
        private const string OutlookFrameClass = "rctrl_renwnd32";
        private const string MsoCommandBarClass = "MsoCommandBar";
        private const string AwesomeBarClass = "AwesomeBar";
        private const string FolderBarName = "FolderBar";
        private const string GenericAfxWindowClass = "AfxWndW";
        private const int PrincipalActionButtonId = 0x10A0;
        private const string LabelClass = "STATIC";
        private const string AttachmentPreviewClass = "OPH Previewer Parent Window";
        private const int ClassNameMaxLength = 256;

        // class names of the hierarchy of classes to the editor window
        private static readonly string[] FolderBarClasses = new string[]
            {
                "AfxWndW", // top level outlook window that contains the folder bar
                "NetUINativeHWNDHost" // The next window containing the folder bar var
            };

        // class names of the hierarchy of classes to the editor window
        private static readonly string[] EditorClassNames = new string[]{
            "AfxWndW", // outer format of the Outlook message
            "AfxWndW", // Inner frame of the Outlook message
            "#32770", // Outlook editor child; maybe needed for calendar invitations
            "AfxWndA", // The next container of the Outlook message; ANSI version
            "_WwB",   // the great-great-grandparent of the Word document; ANSI version
            "_WwG"   // This could well be the Word document window according to Spy++
        };

        // class names of the hierarchy of classes to the editor window
        private static readonly string[] AttachmentPreviewContainerClassNames = new string[]{
            "AfxWndW", // Outer frame
            "#32770",  // Attachment preview window
           };

        private enum EditorClassNameTypes
        {
            OuterFrame = 0,
            EditorContainer = 2,
            ClassWordEditor = 5
        }

        /// <summary>
        /// 
        /// Works with Microsoft Outlook 2007 Legacy UI only
        /// 
        /// Responsibilities: to encapsulate the logic to detect various user interface components
        /// of interest within the Outlook Window and return their window handles
        /// 
        /// Input:
        /// If nothing is passed in, detection will be against the active user interface object; i.e.
        /// the explorer window or
        /// 
        ///     1. A retrieved inspector window that is a currently open Appointment, Message item or Resource item
        ///         - currently open appointments are inspectors or descendants of inspectors
        ///         In this case, explicitly focus Word's window before starting the inspection; or
        ///         
        ///     2. The subject window of Outlook itself
        /// 
        /// Output: 
        /// the window handle of an inspector or the subject window of Outlook itself; null if no inspector found
        /// </summary>
        /// <param name="wantedComponent">indicate whether the Explorer or Inspector is wanted</param>
        /// <param name="wantedSubComponent">indicate whether the Editor Window or inspector window is wanted</param>
        /// <returns>window handle or null if none found</returns>
        public static OutlookWindowRef GetActiveWindow(
            WantedComponent wantedComponent = WantedComponent.Any,
            WantedSubComponent wantedSubComponent = WantedSubComponent.Any)
        {
            // FindWindowEx with a zero parent searches top-level windows, so each pass of this
            // loop tests one top-level frame; the loop ends when the next search after the current
            // handle returns zero.
            IntPtr rctrl_rendwnd32_wnd = WinApi.FindWindowEx(IntPtr.Zero, IntPtr.Zero, OutlookFrameClass, IntPtr.Zero);
            while (rctrl_rendwnd32_wnd != IntPtr.Zero)
            {
                OutlookWindowRef windowRef = null;

                // A handle can be destroyed between enumeration and use, so a dead handle is
                // skipped and the search moves on to the next frame.
                if (WinApi.IsWindow(rctrl_rendwnd32_wnd))
                {
                    bool found = false;

                    // note that there can be multiple OutlookFrameClass window handles that
                    // have the same window name; e.g. 'Inbox - <user> - Microsoft Outlook'.
                    //
                    // if the handle corresponds to an opened inspector, then there will be
                    // three windows of OutlookFrameClass, with the last OutlookFrameClass containing
                    // a single window of OutlookFrameClass, ClassWordEditor or HTMLEditor.  
                    // This last OutlookFrameClass contains the MsoCommandBarDock and MsoCommandBar windows.
                    //
                    // if the handle corresponds to an unopened inspector, then the subsequent
                    // OutlookFrameClass windows are not present.
                    //
                    // if the handle corresponds to an explorer instead, then the subsequent 
                    // OutlookFrameClass window is usually a window of the AwesomeBar class
                    // or FolderBar S.  In less frequent cases, there might be two or more 
                    // OutlookFrameClass windows that precedes the AwesomeBar.
                    //
                    // if the handle corresponds to an explorer with a folder bar
                    // we need to skip the grandparent window

                    IntPtr lastProcessedWindowHandle = rctrl_rendwnd32_wnd;

                    // A nested frame of the same class marks an explorer or an opened inspector;
                    // only its presence matters here, and its own handle is not returned.
                    IntPtr outlookFrameHandle =
                        WinApi.FindWindowEx(lastProcessedWindowHandle, IntPtr.Zero,
                            OutlookFrameClass, IntPtr.Zero);

                    if (outlookFrameHandle != IntPtr.Zero)
                    {
                        // note that FindWindowEx returns the first child window that matches
                        // the specified window class; 
                        // To be more flexible, let's check the next window handle over.
                        IntPtr anotherOutlookFrameHandle =
                            WinApi.FindWindowEx(outlookFrameHandle, IntPtr.Zero,
                                OutlookFrameClass, IntPtr.Zero);

                        // When the frame has a second frame of the same class inside it, the
                        // explorer window is the middle one. A single frame leaves the top-level
                        // handle as the result.
                        if (anotherOutlookFrameHandle != IntPtr.Zero)
                        {
                            lastProcessedWindowHandle = outlookFrameHandle;
                        }

                        found = true;
                    }

                    // The AwesomeBar and folder bar checks run only when no nested frame was
                    // found. They still search from the top-level handle.
                    if (!found)
                    {
                        // some older versions of Outlook .exe file can have the Awesomebar class window
                        // as a direct parent of the Outlook editor window; try first before more specific
                        // containers are tested

                        outlookFrameHandle =
                                WinApi.FindWindowEx(lastProcessedWindowHandle, IntPtr.Zero,
                                    AwesomeBarClass, IntPtr.Zero);

                        if (outlookFrameHandle != IntPtr.Zero)
                        {
                            found = true;
                        }
                    }

                    // test for Outlook folder bar
                    if (!found && GetFolderBarWindow(lastProcessedWindowHandle) != null)
                    {
                        found = true;
                    }

                    // Any match above marks an explorer. When the explorer window itself is
                    // acceptable it is returned at once, before any editor descent.
                    if (found &&
                        ((wantedComponent == WantedComponent.Explorer) || (wantedComponent == WantedComponent.Any)) &&
                        ((wantedSubComponent == WantedSubComponent.Window) || (wantedSubComponent == WantedSubComponent.Any) ))
                    {
                        return new OutlookWindowRef(OutlookHandleType.ExplorerWindow, lastProcessedWindowHandle);
                    }

                    // Goal: if we haven't reached a window with a class of AwesomeBar,
                    // continue the descent.

                    int lastTestedEditorClassName = 
                        wantedSubComponent == WantedSubComponent.Editor ? (int)EditorClassNameTypes.ClassWordEditor : (int)EditorClassNameTypes.OuterFrame;

                    // Each level searches inside the window found at the previous level. A missing
                    // level stops the walk and leaves outlookFrameHandle at zero, so nothing is
                    // reported for this frame.
                    for (int i = 0; i <= lastTestedEditorClassName; ++i)
                    {
                        string editorClassName = EditorClassNames[i];

                        outlookFrameHandle =
                            WinApi.FindWindowEx(lastProcessedWindowHandle, IntPtr.Zero,
                                editorClassName, IntPtr.Zero);

                        if (outlookFrameHandle == IntPtr.Zero)
                        {
                            break;
                        }

                        // The deepest match is held in outlookFrameHandle and not stored as the
                        // parent. Example with Editor: levels 0 to 4 become parents and level 5 is
                        // the editor handle.
                        if (i != lastTestedEditorClassName)
                        {
                            lastProcessedWindowHandle = outlookFrameHandle;
                        }
                    }

                    if (outlookFrameHandle != IntPtr.Zero)
                    {
                        OutlookHandleType handleType = OutlookHandleType.Invalid;
                        IntPtr editorHandle = IntPtr.Zero;
                        switch (wantedSubComponent)
                        {
                            case WantedSubComponent.Window:
                            case WantedSubComponent.Any:
                                {
                                    handleType = OutlookHandleType.InspectorWindow;
                                    editorHandle = lastProcessedWindowHandle;
                                }
                                break;
                            case WantedSubComponent.Editor:
                                {
                                    // found can still be true here when an explorer was seen but
                                    // Explorer or Window was not wanted. The editor is then
                                    // labelled as an explorer editor.
                                    handleType =
                                        (found == true) ?
                                            OutlookHandleType.ExplorerWordEditor
                                            : OutlookHandleType.InspectorWordEditor;
                                    editorHandle = outlookFrameHandle;
                                }
                                break;
                        }

                        windowRef = new OutlookWindowRef(handleType, editorHandle);
                    }
                }

                if (windowRef != null)
                {
                    return windowRef;
                }

                // obtain the next window with the same named class for this handle
                rctrl_rendwnd32_wnd = WinApi.FindWindowEx(IntPtr.Zero,
                    rctrl_rendwnd32_wnd, OutlookFrameClass, IntPtr.Zero);
            }

            return null;
        }

        // Floating windows are reusable
        public static OutlookWindowRef GetFloatingWindow()
        {
            // Only the first top-level MsoCommandBar window is considered. Null is returned when
            // there is none or when it is no longer a window.
            IntPtr hwndDiscardableCoachWindow = WinApi
                .FindWindowEx(IntPtr.Zero, IntPtr.Zero, MsoCommandBarClass, IntPtr.Zero);

            if (hwndDiscardableCoachWindow != IntPtr.Zero && WinApi.IsWindow(hwndDiscardableCoachWindow))
            {
                return new OutlookWindowRef(OutlookHandleType.FloatingMsoCommandBar, hwndDiscardableCoachWindow);
            }

            return null;
        }

        /// <summary>
        /// Provides the Folder Bar window that holds the folder bar window that holds
        /// the folder bar and additional controls in the default view
        /// </summary>
        /// <param name="explorerHandle">The window handle of the explorer window</param>
        public static OutlookWindowRef GetFolderBarWindow(IntPtr explorerHandle)
        {
            // First pattern: an AfxWndW child of the explorer, which holds an AfxWndW child named
            // FolderBar.
            IntPtr hwndGrandparent = WinApi.FindWindowEx(explorerHandle, IntPtr.Zero, GenericAfxWindowClass, IntPtr.Zero);

            if (hwndGrandparent != IntPtr.Zero)
            {
                // attempt to find folder bar using an older search pattern
                IntPtr hwndFolderBar = WinApi.FindWindowEx(hwndGrandparent, IntPtr.Zero, FolderBarClasses[0], FolderBarName);

                if (WinApi.IsWindow(hwndFolderBar))
                {
                    return new OutlookWindowRef(OutlookHandleType.ExplorerFolderBar2007, hwndFolderBar);
                }
            }

            // The old search pattern didn't work, so we need to repeatedly find all the FolderBar 
            // windows and test them

            IntPtr hwndParentFolderBar = WinApi.FindWindowEx(explorerHandle, IntPtr.Zero,
                FolderBarClasses[0], FolderBarName);

            while (hwndParentFolderBar != IntPtr.Zero)
            {
                if (WinApi.IsWindow(hwndParentFolderBar))
                {
                    return new OutlookWindowRef(OutlookHandleType.ExplorerFolderBar, hwndParentFolderBar);
                }

                hwndParentFolderBar = WinApi.FindWindowEx(explorerHandle, hwndParentFolderBar, FolderBarClasses[0], FolderBarName);
            }

            return null;
        }

        /// <summary>
        /// Returns the most acceptable editor window for the inspector or explorer window handle; it will return
        /// the active document window or the Outlook subject editor
        /// </summary>
        /// <param name="parentHandle"></param>
        /// <returns></returns>
        public static OutlookWindowRef GetEditorWindow(IntPtr parentHandle)
        {
            // When parentHandle has no nested frame, the second search is skipped, because
            // FindWindowEx on a zero parent would search top-level windows instead.
            IntPtr outlookFrameHandle = WinApi.FindWindowEx(parentHandle, IntPtr.Zero, OutlookFrameClass, IntPtr.Zero);

            IntPtr anotherOutlookFrameHandle = outlookFrameHandle == IntPtr.Zero ? IntPtr.Zero :
                WinApi.FindWindowEx(outlookFrameHandle, IntPtr.Zero,
                    OutlookFrameClass, IntPtr.Zero);

            if (anotherOutlookFrameHandle != IntPtr.Zero)
            {
                outlookFrameHandle = anotherOutlookFrameHandle;
            }

            // A nested frame means an inspector; otherwise the walk starts from parentHandle
            // itself.
            bool isInspector = outlookFrameHandle != IntPtr.Zero;

            if (!isInspector)
            {
                outlookFrameHandle = parentHandle;
            }

            // note that there can be multiple OutlookFrameClass window handles that
            // have the same window name; e.g. 'Inbox - <user> - Microsoft Outlook'
            //
            IntPtr editorParentHandle = outlookFrameHandle;

            IntPtr editorHandle = IntPtr.Zero;

            // All six levels must be present. Any missing level returns null instead of a partial
            // path.
            for (int i = (int)EditorClassNameTypes.OuterFrame; i <= (int)EditorClassNameTypes.ClassWordEditor; ++i)
            {
                string editorClassName = EditorClassNames[i];

                editorHandle = WinApi.FindWindowEx(editorParentHandle, IntPtr.Zero, editorClassName, IntPtr.Zero);

                if (editorHandle == IntPtr.Zero)
                {
                    break;
                }

                editorParentHandle = editorHandle;
            }

            if (editorHandle == IntPtr.Zero)
            {
                return null;
            }

            // The handle type is mapped from isInspector as written; a found frame gives
            // ExplorerEditor.
            return new OutlookWindowRef(isInspector ? OutlookHandleType.ExplorerWordEditor : OutlookHandleType.InspectorWordEditor, editorHandle);
        }

        /// <summary>
        /// Provides the Principal Action button window inside an Outlook Inspector window
        /// </summary>
        /// <param name="inspectorHandle">The window handle of the Inspector window</param>
        /// <returns>The window handle of the Principal Action button</returns>
        public static OutlookWindowRef GetInspectorPrincipalActionButton(IntPtr inspectorHandle)
        {
            IntPtr parentHandle = inspectorHandle;
            // Descends only to the dialog container (#32770). The button is looked up by control
            // id inside it.
            for (int i = 0; i <= (int)EditorClassNameTypes.EditorContainer; ++i)
            {
                string editorClassName = EditorClassNames[i];

                parentHandle = WinApi.FindWindowEx(parentHandle, IntPtr.Zero, editorClassName, IntPtr.Zero);
                if (parentHandle == IntPtr.Zero)
                {
                    // After a break parentHandle is zero, and GetDlgItem on it is expected to find
                    // nothing, so null is returned.
                    break;
                }
            }

            IntPtr buttonHandle = WinApi.GetDlgItem(parentHandle, PrincipalActionButtonId);

            if (buttonHandle == IntPtr.Zero)
            {
                return null;
            }

            return new OutlookWindowRef(OutlookHandleType.InspectorPrincipalActionButton, buttonHandle);
        }

        public static OutlookWindowRef GetAttachmentPreviewerWindow(IntPtr handleInHierarchy)
        {
            // The search starts from the innermost nested frame when one exists; otherwise it
            // starts from the handle that was passed in.
            IntPtr outlookFrameHandle = WinApi.FindWindowEx(handleInHierarchy, IntPtr.Zero, OutlookFrameClass, IntPtr.Zero);

            if (outlookFrameHandle != IntPtr.Zero)
            {
                IntPtr anotherOutlookFrameHandle =
                    WinApi.FindWindowEx(outlookFrameHandle, IntPtr.Zero,
                    OutlookFrameClass, IntPtr.Zero);

                if (anotherOutlookFrameHandle != IntPtr.Zero)
                {
                    outlookFrameHandle = anotherOutlookFrameHandle;
                }
            }

            if (outlookFrameHandle == IntPtr.Zero)
            {
                outlookFrameHandle = handleInHierarchy;
            }

            var windowClassNameBuilder = new StringBuilder(ClassNameMaxLength);

            // Climbs parents until a window of the Outlook frame class is reached. The passed
            // handle may sit anywhere below that frame, and the loop stops with zero at the top.
            do
            {
                WinApi.GetClassName(outlookFrameHandle, windowClassNameBuilder, ClassNameMaxLength);

                if (string.CompareOrdinal(windowClassNameBuilder.ToString(), OutlookFrameClass) == 0)
                {
                    break;
                }

                outlookFrameHandle = WinApi.GetParent(outlookFrameHandle);

            } while (outlookFrameHandle != IntPtr.Zero);

            if (outlookFrameHandle == IntPtr.Zero)
            {
                return null;
            }

            int numEditorContainers = AttachmentPreviewContainerClassNames.Length;

            // The frame must contain AfxWndW and then #32770 in that order. A missing level means
            // no previewer is returned.
            for (int i = 0; i < numEditorContainers; ++i)
            {
                outlookFrameHandle = WinApi.FindWindowEx(outlookFrameHandle, IntPtr.Zero, AttachmentPreviewContainerClassNames[i], IntPtr.Zero);

                if (outlookFrameHandle == IntPtr.Zero)
                {
                    return null;
                }
            }

            IntPtr directParentHandle = outlookFrameHandle;

            IntPtr labelWindowHandle = WinApi.FindWindowEx(directParentHandle, IntPtr.Zero, LabelClass, IntPtr.Zero);

            // The previewer sits under one of several STATIC siblings, so every label child is
            // searched in turn.
            while (labelWindowHandle != IntPtr.Zero)
            {
                IntPtr attachmentPreviewerHandle =
                    WinApi.FindWindowEx(labelWindowHandle, IntPtr.Zero, AttachmentPreviewClass, IntPtr.Zero);

                if (attachmentPreviewerHandle != IntPtr.Zero)
                {
                    return new OutlookWindowRef(OutlookHandleType.AttachmentPreview, attachmentPreviewerHandle);
                }

                labelWindowHandle = WinApi.FindWindowEx(directParentHandle, labelWindowHandle, LabelClass, IntPtr.Zero);
            }

            return null;
        }
    }
}
