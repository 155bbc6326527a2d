using System;
using System.Reflection;

using DMFactory;

using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.RalroMex
{
    /// <summary>
    /// Represents a portion of an linked value, ex: TableCell[2,3]
    /// The sodak document will identify the link source with a "tag", this object relates to that sodak tag
    /// </summary>
    public class SdmLinkPart
    {
        private readonly Type _linkedPartType = Factory.GetDMLinkLibBLinkedPartType();

        public SdmLinkPart(object linkedPart)
        {
            try
            {
                // A null linked part is stored as is; the failure only appears later when
                // ViewSource or EditSourceFromFmlaBar is invoked.
                RawLinkedPartObject = linkedPart;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Also known as goto, tells DM to activate the found document and portion of the tagged item inside
        /// </summary>
        public void ViewSource(bool newWindow)
        {
            var parameters = new object[]
            {
                newWindow
            };

            // Unlike the other wrappers, exceptions from the invoked member are not caught here
            // and reach the caller.
            _linkedPartType.InvokeMember("ViewSource",
                BindingFlags.InvokeMethod, null,
                RawLinkedPartObject, parameters);
        }

        /// <summary>
        /// This calls editsource inside the document for the linked value
        /// </summary>
        /// <param name="newWindow">If true, will open the linked document in the new Word Window</param>
        public void EditSourceFromFmlaBar(bool newWindow)
        {
            object[] parameters = new object[] { newWindow };

            // Exceptions are not caught here either, so the caller has to handle failures from the
            // editor.
            this._linkedPartType.InvokeMember("EditSourceFromFmlaBar",
                BindingFlags.InvokeMethod, null,
                RawLinkedPartObject, parameters);
        }

        /// <summary>
        /// Actually a cLinkedPart from dmlinklib
        /// </summary>
        private object RawLinkedPartObject { get; set; }
    }
}
