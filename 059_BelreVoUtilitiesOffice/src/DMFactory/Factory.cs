/*
 * Builds an undo/redo controller for an Office application by late binding. It loads the type
 * named by XLLibPublicTypeInfo, creates an instance, calls NewPublicNonDM with the application and
 * null, then calls iUndoRedo(false) to get the controller.
 */
using System;
using System.Reflection;

namespace BelreVo.Utilities.Office.DMFactory
{
    public static class Factory
    {
        public static DMInterfaces.IRedoUndoController GetUndoRedoController(object officeApp)
        {
            var typeInfo = new XLLibPublicTypeInfo().GetTypeInfo();

            // A type that cannot be resolved yields null, with no further log entry here.
            if (typeInfo == null)
            {
                return null;
            }

            var libPublicInstance = Activator.CreateInstance(typeInfo);
            object[] parameters = { officeApp, null };

            // This sets the XLLibPublic member. Not DM pub. classification - we want undo and redo objects only.
            typeInfo.InvokeMember(
                "NewPublicNonDM",
                BindingFlags.InvokeMethod,
                null,
                libPublicInstance,
                parameters);

            parameters = new object[] { false };       // False - Non-DM used for undo/redo
            var undoRedoController = typeInfo.InvokeMember("iUndoRedo", BindingFlags.InvokeMethod, null, libPublicInstance,
                parameters) as DMInterfaces.IRedoUndoController;

            // The 'as' cast makes both a null return and a wrong result type end up here.
            if (undoRedoController == null)
            {
                OfficeLogger.Error("Failed to get IRedoUndoController.");
                return null;
            }

            return undoRedoController;
        }
    }
}
