using System;
using System.Reflection;

using DMFactory;
using DMInterfaces;

using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.RalroMex
{
    /// <summary>
    /// <see cref="SdmLinkInfo"/> represents a DM 'SDM' type link. These SDM objects mate Marketing with Sodak 
    /// documents and/or collections of marketing documents
    /// This class is not concerned with "CodedCell" links.  
    /// The CodedCell class was written to provide a little additional functionality (based on the user selecting a cell).
    /// This class only acts upon DM SDM links
    /// These links are stored in a multi-dimensional array: [Worksheet number, n sheets][SDM link number, by sheet][LinkItem]
    /// Worksheet entries contain at least 1 sheetlink entry, this is a singleton array bound in the range 0 to n
    /// Worksheet entries can have 0..n sdmlinks, each link item sits in an array bound in the range 0 to n
    /// Worksheet entries can have 0..n LinkItems
    /// </summary>
    public class SdmLinkInfo
    {
        private readonly Type _cLinkInfoType = Factory.GetBelroRenLinkInfoType();
        private readonly Type _iLinkedItemXlType = Factory.BelroRenLinkedItemXLTypeInfo();
        private readonly Type _iSourceType = Factory.DMLinkLibBSourceTypeInfo();

        /// <summary>
        /// This type supports Ralromex linking, this class is a wrapper around DM types
        /// </summary>
        /// <param name="linkInfo"> A link item in Mkt collection of links</param>
        public SdmLinkInfo(object linkInfo)
        {
            try
            {
                //Store the object (this is the DM type being wrapped by this class)
                RawLinkInfoObject = linkInfo;

                // The LinkedPart lookup depends on RawLinkInfoObject, so the assignment above must
                // come first; if the lookup fails, the exception is logged and LinkedPart stays
                // null, so callers must null-check it.
                object cLinkedPart = GetObjProp("LinkedPart");
                LinkedPart = new SdmLinkPart(cLinkedPart);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        //Common member functions
        private string GetTextProp(string propName)
        {
            try
            {
                // The cast throws if the property returns a non-string; it is caught below and
                // turns into an empty string, so callers cannot tell a failed read from an empty
                // value.
                return (string)_cLinkInfoType.InvokeMember(
                    propName, BindingFlags.GetProperty, null, RawLinkInfoObject, null);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
                return "";
            }
        }

        private int GetLongProp(string propName)
        {
            try
            {
                // A failed read or a value that does not unbox to int is logged and returns 0,
                // which is also a valid zero-based position, so 0 does not prove the read worked.
                return (int)_cLinkInfoType.InvokeMember(
                    propName, BindingFlags.GetProperty, null, RawLinkInfoObject, null);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
                return 0;
            }
        }

        /// <summary>
        /// Pass shouldLogException as false for properties that may legitimately be absent, so a
        /// missing member returns null without filling the log.
        /// </summary>
        private object GetObjProp(string propName, bool shouldLogException = true)
        {
            return GetProperty(_cLinkInfoType, RawLinkInfoObject, propName, shouldLogException);
        }

        [System.Diagnostics.DebuggerStepThrough]
        private static object GetProperty(
            Type targetType, object target, string propertyName, bool shouldLogException = true)
        {
            try
            {
                // Get the type of the property and use it to invoke the property on the target
                return targetType.InvokeMember(propertyName, BindingFlags.GetProperty, null, target, null);
            }
            catch (Exception ex)
            {
                // Every failure, including a missing member, comes back as null, so callers see
                // null both for "no value" and for "lookup failed".
                if (shouldLogException)
                {
                    TPLogger.Error(ex);
                }
                return null;
            }
        }

        /// <summary>
        /// Removes the URI prefix from the <paramref name="fullName"/>
        /// </summary>
        /// <param name="fullName">The full link info name to be processed</param>
        /// <param name="displayName">
        /// The link info display name.
        /// If the <paramref name="fullName"/> is "BelreVo Source Document Collection" and the
        /// <paramref name="displayName"/> is non-null, the processed name would be set to
        /// "<paramref name="displayName"/> (BelreVo Source Document Collection)"
        /// </param>
        /// <returns>A processed full name.</returns>
        private static string ProcessSourceFullName(string fullName, string displayName)
        {
            try
            {
                // A null or empty name gives String.Empty, so consumers always get a non-null
                // string from SourceFullName.
                if (String.IsNullOrEmpty(fullName))
                {
                    return String.Empty;
                }

                string processedFullName = fullName;
                const string uriPrefix = "file:///";
                if (processedFullName.StartsWith(uriPrefix))
                {
                    int prefixLength = uriPrefix.Length;
                    processedFullName = processedFullName.Substring(prefixLength);
                }

                // This link is a link to a Tearsheet or a Source Collection
                // The returned value from SourceFullName is not enough to distinguish the name of the source.
                // Set the value of processedFullName to DisplayName before return
                if (processedFullName == "BelreVo Source Document Collection" && displayName != null)
                {
                    processedFullName = string.Format("{0} ({1})", displayName, processedFullName);
                }

                return processedFullName;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
                return String.Empty;
            }
        }

        /// <summary>
        /// Should be the same as the property piece value always
        /// </summary>
        public string FullItemText
        {
            get { return GetTextProp("FullItemText"); }
        }

        /// <summary>
        /// Context string that shows up in latest list, activity based info as opposed to contex
        /// </summary>
        public string SourceContext
        {
            get { return GetTextProp("SourceContext"); }
            set
            {
                try
                {
                    // Each read of Source goes back to the wrapped object, so a null here means
                    // the lookup failed and the setter gives up silently apart from the log.
                    if (Source == null)
                    {
                        TPLogger.Error(@"Failed to set source context because source cannot be fetched.");
                        return;
                    }

                    // The context is written on the Source object through the source type, not on
                    // the link info, which only exposes it for reading.
                    this._iSourceType.InvokeMember("Context", BindingFlags.SetProperty, null, Source, new object[] { value });
                }
                catch (Exception ex)
                {
                    TPLogger.Error(@"Failed to set source context", ex);
                }
            }
        }

        /// <summary>
        /// Combining types, example: excel and link (SDM linking type)
        /// </summary>
        public string LinkClass
        {
            get { return GetTextProp("LinkClass"); }
        }

        /// <summary>
        /// Full name is the entire path for the tearsheet, including the file name
        /// </summary>
        public string SourceFullName
        {
            // SourceDisplayName is read on every access, even when the collection rule does not
            // apply.
            get { return ProcessSourceFullName(GetTextProp("SourceFullName"), SourceDisplayName); }
        }

        /// <summary>
        /// Name of tearsheet, DM represents tearsheets with the File name without ext for display purposes
        /// </summary>
        public string SourceDisplayName
        {
            get { return GetTextProp("SourceDisplayName"); }
        }

        /// <summary>
        /// When the SDM was linked, in timespan format
        /// </summary>
        public string Created
        {
            get { return GetTextProp("Created"); }
        }

        /// <summary>
        /// Returns the in-situ information, if a sdm link is in a table, the table name and cell address are included
        /// </summary>
        public string PieceValue
        {
            get { return GetTextProp("PieceValue"); }
        }

        /// <summary>
        /// This is only valid in excel context, only works with MktDoc when called from Excel app
        /// </summary>
        public string CellAddress
        {
            get { return GetTextProp("CellAddress"); }
        }

        /// <summary>
        /// This works with MktDoc: Zero-based part position, part is what is represented in tearsheet metadata, ex: BodyText[0]
        /// </summary>
        public int PartPosition
        {
            get { return GetLongProp("PartPosition"); }
        }

        /// <summary>
        /// Piece start is the relative location within the context string, this is not the range reference
        /// </summary>
        public int PieceStart
        {
            get { return GetLongProp("PieceStart"); }
        }

        /// <summary>
        /// This is a part reference, indicates the "tag" that was used in front of the text to mark the origin of the tearsheet
        /// </summary>
        public SdmLinkPart LinkedPart { get; private set; }

        /// <summary>
        /// Gets the comment controller.
        /// </summary>
        public ICommentController CommentController
        {
            // Exceptions are not logged here, and a result that does not implement
            // ICommentController also comes back as null.
            get { return GetObjProp("CommentsController", false) as ICommentController; }
        }

        /// <summary>
        /// Zero-based index of the link that has the focus
        /// </summary>
        public int PartIndex { get; set; }

        /// <summary>
        /// Holds the wrapped link info object; it is set only in the constructor, and every
        /// property reads through it on each access.
        /// </summary>
        private object RawLinkInfoObject { get; set; }

        /// <summary><para>
        /// This method invokes 'StoreLinkInfo' on the xlitem and currently used cLinkInfo to save
        /// the information against the cell.
        /// </para>
        /// <para>
        /// This should be used any time the link to a cell in a workbook has been removed.
        /// We now require xlitem and linkitem to be set to invoke 'StoreLinkInfo'.
        /// DM/WB have added a failsafe for cell not being in edit mode but this is not enough
        /// considering this is not called EVERY time and rest of linked information needs to be correct.
        ///
        /// Examples are: cell changes, cell unlinked, cell value changes, cell "deleted"
        /// </para>
        /// </summary>
        public void SaveLinkInfoToWorkbook()
        {
            try
            {
                // XLItem and LinkedItem are each fetched once into locals and null-checked; the XL
                // item is the one StoreLinkInfo is called on.
                object xlItem = XLItem;
                if (xlItem == null)
                {
                    TPLogger.Error(@"Failed to save link info into workbook because XLItem cannot be fetched.");
                    return;
                }

                object linkedItem = LinkedItem;
                if (linkedItem == null)
                {
                    TPLogger.Error(@"Failed to save link info into workbook because LinkedItem cannot be fetched.");
                    return;
                }

                object[] parameters = new object[] { RawLinkInfoObject };
                // StoreLinkInfo is called on the XL item with this link info as its only
                // argument; a false result is only logged, so callers cannot tell whether the save
                // worked.
                if (!(bool)_iLinkedItemXlType.InvokeMember(
                    "StoreLinkInfo", BindingFlags.InvokeMethod, null, xlItem, parameters))
                {
                    TPLogger.Error(@"Failed to save link info into workbook.");
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(@"Failed to save link info into workbook.", ex);
            }
        }

        /// <summary>
        /// Gets the Workbook object used to display the content from cLinkInfo.
        /// </summary>
        public object XLItem
        {
            get
            {
                try
                {
                    // GetObjProp already catches and logs, so this catch is only reached if that
                    // behaviour changes; either way the result on failure is null.
                    return GetObjProp("XLItem");
                }
                catch (Exception ex)
                {
                    TPLogger.Error(@"Failed to get XLItem from cLinkInfo", ex);
                }

                return null;
            }
        }

        public object LinkedItem
        {
            get
            {
                try
                {
                    return GetObjProp("LinkedItem");
                }
                catch (Exception ex)
                {
                    TPLogger.Error(@"Failed to get LinkedItem from cLinkInfo", ex);
                }

                return null;
            }
        }

        public object Source
        {
            get
            {
                try
                {
                    return GetObjProp("Source");
                }
                catch (Exception ex)
                {
                    TPLogger.Error(@"Failed to get Source from cLinkInfo", ex);
                }

                return null;
            }
        }
    }
}
