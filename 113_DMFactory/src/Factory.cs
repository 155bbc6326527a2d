using DMInterfaces;

using System;

using EvtaTra.Utilities;

namespace DMFactory
{
    /// <summary>
    /// Factory class to provide a central class to instantiate various supported classes without
    /// having to know the exact assembly/class name/progID etc.
    /// </summary>
    public static class Factory
    {
        /// <summary>
        /// Get an instance of the HotKeyController class.
        /// </summary>
        /// <returns></returns>
        public static IHotKeyController GetHotKeyController()
        {
            // Resolves the type from the loaded assembly on every call; a null here means the load
            // or lookup already failed and was logged.
            Type hkType = new VBLibPublicTypeInfo().GetTypeInfo();
            if (hkType == null)
            {
                return null;
            }
            // The instance is cast to the interface with "as", so a type that loads but does not
            // implement IHotKeyController yields null rather than an exception.
            IHotKeyController ret = Activator.CreateInstance(hkType) as IHotKeyController;
            if (ret == null)
            {
                Logger.LogError("Failed to cast DMVBLibB.iVBLibPublic into IHotkeyController.", callerMember: "GetHotKeyController");
                return null;
            }
            return ret;
        }

        /// <summary>
        /// Returns null when the type cannot be resolved or the second call does not yield an
        /// IRedoUndoController; exceptions thrown by the invoked members are not caught here.
        /// </summary>
        public static IRedoUndoController GetUndoRedoController(object officeApp)
        {
            Type urType = new XLLibPublicTypeInfo().GetTypeInfo();
            if (urType == null)
            {
                return null;
            }
            object urInstance = Activator.CreateInstance(urType);
            // The second argument is passed as null; the member receives exactly these two
            // positional values, so the array length must match its signature.
            object[] dmArgs = new object[] { officeApp, null };

            // Must run before iUndoRedo, since it hands the office application to the new instance
            // that iUndoRedo then works with.
            urType.InvokeMember("NewPublicNonDM",
                      System.Reflection.BindingFlags.InvokeMethod, null,
                      urInstance, dmArgs);
            // A fresh array is built because iUndoRedo takes a single boolean argument, passed
            // here as false.
            dmArgs = new object[] { false };

            // Late-bound call by name, so renaming the member in the component breaks this only at
            // run time, as a MissingMethodException.
            IRedoUndoController ret = urType.InvokeMember("iUndoRedo",
                System.Reflection.BindingFlags.InvokeMethod, null,
                urInstance, dmArgs) as IRedoUndoController;
            if (ret == null)
            {
                Logger.LogError("Failed to get IRedoUndoController.", callerMember: "GetUndoRedoController");
                return null;
            }
            return ret;
        }

        /// <summary>
        /// Get the DMCoiLib type.
        /// </summary>
        /// <returns></returns>
        public static Type GetCoiLibType()
        {
            // The remaining getters return the resolved Type or null, and never create an
            // instance; callers must check for null.
            return new DMCoiLibTypeInfo().GetTypeInfo();
        }

        /// <summary>
        /// Get the RensaLor.Dispatcher type.
        /// </summary>
        /// <returns></returns>
        public static Type GetRensaLorDispatcherType()
        {
            return new RensaLorDispatcherTypeInfo().GetTypeInfo();
        }

        /// <summary>
        /// Get the DMLinkLibB.iLinkedPart type.
        /// </summary>
        /// <returns></returns>
        public static Type GetDMLinkLibBLinkedPartType()
        {
            return new DMLinkLibBLinkedPartTypeInfo().GetTypeInfo();
        }

        /// <summary>
        /// Get the BelroRen.cLinkInfo type.
        /// </summary>
        /// <returns></returns>
        public static Type GetBelroRenLinkInfoType()
        {
            return new BelroRenLinkInfoTypeInfo().GetTypeInfo();
        }

        /// <summary>
        /// Get the BelroRen.iLinkedItemXL type.
        /// </summary>
        /// <returns></returns>
        public static Type BelroRenLinkedItemXLTypeInfo()
        {
            return new BelroRenLinkedItemXLTypeInfo().GetTypeInfo();
        }

        /// <summary>
        /// Get the DMLinkLibB.iSource type.
        /// </summary>
        /// <returns></returns>
        public static Type DMLinkLibBSourceTypeInfo()
        {
            return new DMLinkLibBSourceTypeInfo().GetTypeInfo();
        }

        /// <summary>
        /// Get the DMPresLinkPPT.iGlobalExternal type.
        /// </summary>
        /// <returns></returns>
        public static Type DMPresLinkPPTDispatcherTypeInfo()
        {
            return new DMPresLinkPPTDispatcherTypeInfo().GetTypeInfo();
        }

        /// <summary>
        /// Get the LanteRen.iGlobal type.
        /// </summary>
        /// <returns></returns>
        public static Type LanteRenDispatcherTypeInfo()
        {
            return new LanteRenDispatcherTypeInfo().GetTypeInfo();
        }

    }
}
