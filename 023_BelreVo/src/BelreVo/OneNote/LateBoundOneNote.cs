/*
 * Drives a running OneNote instance entirely through reflection. The constructor keeps the
 * application object and the assembly of its runtime type. Each public method builds an exact
 * parameter-type array, using GetOneNoteType to find OneNote's enums and interfaces in that
 * assembly, and hands it with an argument array to InvokeOneNoteMethod, or reads properties
 * through GetOneNoteProperty. Out parameters are read back from the argument array after the call.
 * All three helpers log the exceptions they catch and rethrow them.
 */
using System;
using System.Reflection;
using BelreVo.Utilities.Atlas;

namespace BelreVo.OneNote
{
    internal class LateBoundOneNote
    {
        private readonly Assembly _oneNoteAssembly;
        private readonly object _oneNoteApp;

        /// <summary>
        /// Constructor for late bound class - throws an exception if an error occurs while loading the OneNote application.
        /// </summary>
        public LateBoundOneNote()
        {
            // Look at this link for details about registering the OneNotePIA dll in the GAC to avoid major versioning issues as we move forwards
            // http://msdn.microsoft.com/en-us/library/0405t9c5.aspx

            Type t = Microsoft.VisualBasic.Interaction.CreateObject("OneNote.Application").GetType();
            // Every later GetOneNoteType lookup searches this assembly, so OneNote's enums and
            // interfaces must live beside the application's runtime type.
            this._oneNoteAssembly = Assembly.GetAssembly(t);
            // This instance, not the object CreateObject returned, is the target of every method
            // call and the root of every property chain.
            this._oneNoteApp = Activator.CreateInstance(t);
        }

        public int GetOneNoteAssemblyVersion()
        {
           return this._oneNoteAssembly.GetName().Version.Major;
        }

        /// <summary>
        /// The argTypes entries must match the interop parameters exactly or GetMethod finds no
        /// overload; the out string is described as a by-ref string type, with a null placeholder
        /// in args.
        /// </summary>
        public void GetHierarchy(string startNodeId, Constants.HierarchyScope hScope, out string outputXml, Constants.XMLSchema xmlSchema = Constants.XMLSchema.xs2010)
        {
            Type[] argTypes = new[] { typeof(string), GetOneNoteType("Microsoft.Office.Interop.OneNote.HierarchyScope"), typeof(string).MakeByRefType(), GetOneNoteType("Microsoft.Office.Interop.OneNote.XMLSchema") };
            // hScope and xmlSchema are still the add-in's own enum values here;
            // InvokeOneNoteMethod replaces them with OneNote's enum values before the call.
            object[] args = new object[] { startNodeId, hScope, null, xmlSchema };
            this.InvokeOneNoteMethod(this._oneNoteApp, "GetHierarchy", argTypes, args);
            // Reflection writes the by-ref result back into this same array, so index 2 now holds
            // the hierarchy XML.
            outputXml = (string)args[2];
        }

        public void Publish(string hierarchyId, string targetFilePath, Constants.PublishFormat publishFormat)
        {
            Type[] argTypes = new[] { typeof(string), typeof(string), GetOneNoteType("Microsoft.Office.Interop.OneNote.PublishFormat") };
            object[] args = new object[] { hierarchyId, targetFilePath, publishFormat };
            this.InvokeOneNoteMethod(this._oneNoteApp, "Publish", argTypes, args);
        }

        public void GetPageContent(string pageId, out string outputXml, Constants.PageInfo pageInfo, Constants.XMLSchema xmlSchema)
        {
            Type[] argTypes = new[] { typeof(string), typeof(string).MakeByRefType(), GetOneNoteType("Microsoft.Office.Interop.OneNote.PageInfo"), GetOneNoteType("Microsoft.Office.Interop.OneNote.XMLSchema") };
            object[] args = new object[] { pageId, null, pageInfo, xmlSchema };
            this.InvokeOneNoteMethod(this._oneNoteApp, "GetPageContent", argTypes, args);
            outputXml = (string)args[1];
        }

        /// <summary>
        /// Left unset, dateExpectedLastModified passes default(DateTime), which is
        /// DateTime.MinValue.
        /// </summary>
        public void UpdatePageContent(string bstrPageChangesXmlIn, DateTime dateExpectedLastModified = default, Constants.XMLSchema xmlSchema = Constants.XMLSchema.xs2010)
        {
            Type[] argTypes = new[] { typeof(string), typeof(DateTime), GetOneNoteType("Microsoft.Office.Interop.OneNote.XMLSchema") };
            object[] args = new object[] { bstrPageChangesXmlIn, dateExpectedLastModified, xmlSchema };
            this.InvokeOneNoteMethod(this._oneNoteApp, "UpdatePageContent", argTypes, args);
        }

        public void OpenHierarchy(string bstrPath, string bstrRelativeToObjectID, out string pbstrObjectID, Constants.CreateFileType fileType)
        {
            Type[] argTypes = new[] { typeof(string), typeof(string), typeof(string).MakeByRefType(), GetOneNoteType("Microsoft.Office.Interop.OneNote.CreateFileType") };
            object[] args = new object[] { bstrPath, bstrRelativeToObjectID, null, fileType };
            this.InvokeOneNoteMethod(this._oneNoteApp, "OpenHierarchy", argTypes, args);
            pbstrObjectID = (string)args[2];
        }

        public void CreateNewPage(string bstrSectionID, out string pbstrPageID)
        {
            Type[] argTypes = new[] { typeof(string), typeof(string).MakeByRefType() };
            object[] args = new object[] { bstrSectionID, null };
            this.InvokeOneNoteMethod(this._oneNoteApp, "CreateNewPage", argTypes, args);
            pbstrPageID = (string)args[1];
        }

        /// <summary>
        /// Walks Windows, then CurrentWindow, then WindowHandle. The first read uses the
        /// application's runtime type, and the other two use OneNote interface types looked up by
        /// name.
        /// </summary>
        public ulong GetWindowHandle()
        {
            object oneNoteWindows = this.GetOneNoteProperty(this._oneNoteApp, this._oneNoteApp.GetType(), "Windows");
            object currentWindow = this.GetOneNoteProperty(oneNoteWindows, GetOneNoteType("Microsoft.Office.Interop.OneNote.Windows"), "CurrentWindow");
            // The cast unboxes, so it throws InvalidCastException unless the property returns a
            // boxed ulong.
            return (ulong)this.GetOneNoteProperty(currentWindow, GetOneNoteType("Microsoft.Office.Interop.OneNote.Window"), "WindowHandle");
        }

        public string GetCurrentIdFromDepth(Constants.OneNoteDepth depth)
        {
            object oneNoteWindows = this.GetOneNoteProperty(this._oneNoteApp, this._oneNoteApp.GetType(), "Windows");
            object currentWindow = this.GetOneNoteProperty(oneNoteWindows, GetOneNoteType("Microsoft.Office.Interop.OneNote.Windows"), "CurrentWindow");

            string result = null;
            // Any depth outside the three cases leaves result null, and a property value that is
            // not a string also gives null through the as cast.
            switch (depth)
            {
                case Constants.OneNoteDepth.Notebook:
                    result = this.GetOneNoteProperty(currentWindow, GetOneNoteType("Microsoft.Office.Interop.OneNote.Window"), "CurrentNotebookId") as string;
                    break;
                case Constants.OneNoteDepth.Section:
                    result = this.GetOneNoteProperty(currentWindow, GetOneNoteType("Microsoft.Office.Interop.OneNote.Window"), "CurrentSectionId") as string;
                    break;
                case Constants.OneNoteDepth.Page:
                    result = this.GetOneNoteProperty(currentWindow, GetOneNoteType("Microsoft.Office.Interop.OneNote.Window"), "CurrentPageId") as string;
                    break;
                default:
                    Log.Error("A OneNoteDepth other than Notebook/Section/Page was used. ");
                    break;
            }

            return result;
        }

        /// <summary>
        /// A missing property makes GetProperty return null, so the chained GetGetMethod call
        /// throws NullReferenceException; that, like any getter failure, is logged with the
        /// property name and rethrown.
        /// </summary>
        private object GetOneNoteProperty(object oneNoteObj, Type oneNoteType, string propertyName)
        {
            object result = null;
            try
            {
                result = oneNoteType.GetProperty(propertyName).GetGetMethod().Invoke(oneNoteObj, null);
            }
            catch (Exception ex)
            {
                Log.Error($"Unable to find OneNote property {propertyName} for object [{oneNoteObj.ToString()}]", ex);
                throw;
            }
            return result;
        }

        private object InvokeOneNoteMethod(object oneNoteObj, string methodName, Type[] argTypes, params object[] args)
        {
            object result = null;
            try
            {
                // If no method matches the name and argument types, GetMethod returns null and the
                // Invoke call throws, which is logged here and rethrown.
                // The add-in's own enums become OneNote's, which the interop method takes.
                for (int i = 0; i < args.Length; i++)
                {
                    // An argument is converted only when it is an enum and its parameter expects
                    // one, so strings, nulls and the DateTime pass through untouched.
                    if (args[i] is Enum && argTypes[i].IsEnum)
                    {
                        // Enum.ToObject maps by underlying number, so an add-in value of 2 becomes
                        // OneNote's member whose value is 2; the Constants enums must share
                        // OneNote's numbering. The array is the caller's own, so the caller also
                        // sees the converted values.
                        args[i] = Enum.ToObject(argTypes[i], args[i]);
                    }
                }
                // Invoke writes by-ref results into args, which is how the wrappers read their out
                // values; none of the callers in this class use the returned object.
                result = oneNoteObj.GetType()
                    .GetMethod(methodName, argTypes)
                    .Invoke(oneNoteObj, args);
            }
            catch (Exception ex)
            {
                Log.Error($"Unable to find OneNote method {methodName} for object [{oneNoteObj.ToString()}]", ex);
                throw;
            }
            return result;
        }

        /// <summary>
        /// Assembly.GetType returns null rather than throwing for an unknown name, so a wrong name
        /// passes through here and fails later inside the invoke or property helper, which logs it.
        /// </summary>
        private Type GetOneNoteType(string fullName)
        {
            Type result = null;
            try
            {
                result = this._oneNoteAssembly.GetType(fullName);
            }
            catch (Exception ex)
            {
                Log.Error($"Unable to find the type for {fullName} in the OneNote interop assembly.", ex);
                throw;
            }

            return result;
        }
    }
}
