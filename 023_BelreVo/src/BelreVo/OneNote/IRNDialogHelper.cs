using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Management;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;
using System.Xml;
using BelreVo.Interop.IRNDialog;
using BelreVo.Utilities.Atlas;
using HtmlAgilityPack;

namespace BelreVo.OneNote
{
    /// <summary>
    /// Fills the research-note entry dialog from the current OneNote notebook, section or page.
    /// Every public method creates its own IRNLauncher and releases it in a finally block.
    /// </summary>
    internal class IRNDialogHelper
    {
        readonly LateBoundOneNote _lateBoundOneNoteApp;

        /// <summary>
        /// Maps each publish format to the extension of the exported temp file. The two .one
        /// formats share an extension.
        /// </summary>
        readonly Dictionary<Constants.PublishFormat, string> _publishFormatExtension;

        public IRNDialogHelper()
        {
            _publishFormatExtension = new Dictionary<Constants.PublishFormat, string>
            {
                {Constants.PublishFormat.pfOneNote, ".one"},
                {Constants.PublishFormat.pfOneNotePackage, ".onepkg"},
                {Constants.PublishFormat.pfMHTML, ".mht"},
                {Constants.PublishFormat.pfPDF, ".pdf"},
                {Constants.PublishFormat.pfXPS, ".xps"},
                {Constants.PublishFormat.pfWord, ".doc"},
                {Constants.PublishFormat.pfEMF, ".emf"},
                {Constants.PublishFormat.pfHTML, ".html"},
                {Constants.PublishFormat.pfOneNote2007, ".one"},
            };
            _lateBoundOneNoteApp = new LateBoundOneNote();
        }

        /// <summary>
        /// The dialog is started without waiting. The COM reference is released as soon as
        /// startAsynchronously returns.
        /// </summary>
        public void LaunchDialogAsync()
        {
            IRNLauncher irn = null;

            try
            {
                irn = new IRNLauncherClass();
                LaunchDialog(irn, Constants.IrnLaunchType.Async);
            }
            finally
            {
                if (irn != null && System.Runtime.InteropServices.Marshal.IsComObject(irn))
                {
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(irn);
                }
            }
        }

        /// <summary>
        /// Blocks until the user closes the dialog.
        /// </summary>
        public void LaunchDialogSync()
        {
            IRNLauncher irn = null;

            try
            {
                irn = new IRNLauncherClass();
                LaunchDialog(irn, Constants.IrnLaunchType.Sync);
            }
            finally
            {
                if (irn != null && System.Runtime.InteropServices.Marshal.IsComObject(irn))
                {
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(irn);
                }
            }
        }

        /// <summary>
        /// COM failures are reported to the user and logged here, so callers never see a
        /// COMException from launching.
        /// </summary>
        void LaunchDialog(IRNLauncher irn, Constants.IrnLaunchType launchType)
        {
            try
            {
                if (launchType == Constants.IrnLaunchType.Sync)
                {
                    //OneNote 2013 has a bug where the IRN dialog when launched synchronously will use the OneNote window as its parent regardless of what is set to the parent property
                    //so the code will not set the parent window explicitly for OneNote 2013. OneNote 2013 has uses the property assembly version 15.
                    //OneNote 2016 uses the property assembly version of 16.    
                    if (_lateBoundOneNoteApp.GetOneNoteAssemblyVersion() != 15)
                    {
                        irn.parent = _lateBoundOneNoteApp.GetWindowHandle();
                    }
                    irn.runToCompletion();
                }
                else
                {
                    // The asynchronous path always sets the OneNote window as the parent, whatever
                    // the OneNote version.
                    irn.parent = _lateBoundOneNoteApp.GetWindowHandle();
                    irn.startAsynchronously();
                }               
            }
            catch (System.Runtime.InteropServices.COMException e)
            {
                OneNoteWindowHelper.ShowError("Unable to open the detail form.");
                Log.Error("Unable to open the detail form.", e);
            }
        }

        /// <summary>
        /// Sends a link to the notebook that holds the current selection rather than exported
        /// content.
        /// </summary>
        public void AddLink()
        {
            IRNLauncher irn = null;

            try
            {
                irn = new IRNLauncherClass();
                string currentSection = _lateBoundOneNoteApp.GetCurrentIdFromDepth(Constants.OneNoteDepth.Notebook);

                //Set the title of the IRN form
                string title = GetName(currentSection);
                irn.title = title;

                string xmlString;
                _lateBoundOneNoteApp.GetHierarchy("", Constants.HierarchyScope.hsPages, out xmlString);

                XmlDocument xmlDocument = new XmlDocument();
                xmlDocument.LoadXml(xmlString);
                XmlNamespaceManager nameSpaceManager = new XmlNamespaceManager(xmlDocument.NameTable);
                nameSpaceManager.AddNamespace("one", "http://schemas.microsoft.com/office/onenote/2010/onenote");

                //the desired notebook
                XmlNode notebook = xmlDocument.SelectSingleNode("//one:Notebook[@ID='" + currentSection + "']", nameSpaceManager);

                // The link is this prefix followed by the notebook path. A mapped drive path is
                // first rewritten into UNC form, so the link is not tied to a drive letter.
                string link = @"onenote:\\\";
                link += ResolveToUNC(notebook.Attributes["path"].Value);
                irn.link = link;
                LaunchDialog(irn, Constants.IrnLaunchType.Async);
            }
            catch (System.Runtime.InteropServices.COMException e)
            {
                OneNoteWindowHelper.ShowError("Unable to add a link to the OneNote page.");
                Log.Error("Unable to open the detail form.", e);
            }
            catch (XmlException e)
            {
                OneNoteWindowHelper.ShowError("Unable to add a link to the OneNote page.");
                Log.Error("There is a load or parse error in the XML, document remains empty. ", e);
            }
            finally
            {
                if (irn != null && System.Runtime.InteropServices.Marshal.IsComObject(irn))
                {
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(irn);
                }
            }
        }

        /// <summary>
        /// Publishes the notebook, section or page at the given depth to a temp file in the chosen
        /// format and attaches that file.
        /// </summary>
        public void AttachFile(Constants.OneNoteDepth depth, Constants.PublishFormat format)
        {
            IRNLauncher irn = null;

            try
            {
                irn = new IRNLauncherClass();
                // GetTempPath ends with a separator, so the file name can be appended directly.
                string fileName = Path.GetTempPath();
                string currentId = _lateBoundOneNoteApp.GetCurrentIdFromDepth(depth);

                string title = GetName(currentId);
                string extension = _publishFormatExtension[format];

                irn.title = title;

                //Remove characters that are invalid in a file name
                title = MakeValidFileName(title);

                fileName = fileName + title + extension;

                // Never overwrites an existing temp file. Example: if "Q3 Notes.pdf" exists, it
                // tries "Q3 Notes(1).pdf", then "Q3 Notes(2).pdf", and so on.
                int counter = 1;
                while (File.Exists(fileName))
                {
                    fileName = Path.GetTempPath() + title + "(" + counter + ")" + extension;
                    counter++;
                }

                try
                {
                    _lateBoundOneNoteApp.Publish(currentId, fileName, format);
                    irn.attachFile(fileName);
                    // The dialog runs synchronously here because the finally block below deletes
                    // the published file; an asynchronous launch would return before the dialog
                    // has finished with the attachment.
                    LaunchDialog(irn, Constants.IrnLaunchType.Sync);
                }
                finally
                {
                    // Runs whether or not publishing or the dialog failed, so each exported copy
                    // is removed from the temp folder once the dialog has closed.
                    File.Delete(fileName);
                }
            }
            catch (System.Runtime.InteropServices.COMException e)
            {
                OneNoteWindowHelper.ShowError("Unable to attach file due to an error.");
                Log.Error("COM exception trying to call RMS functions or OneNote object model. ", e);
            }
            catch (System.Security.SecurityException e)
            {
                OneNoteWindowHelper.ShowError("User does not have permission to access the %TEMP% directory.");
                Log.Error("User does not have permission to access the %TEMP% directory.", e);
            }
            catch (SystemException e)
            {
                OneNoteWindowHelper.ShowError("Unable to attach file due to an error.");
                Log.Error("Unable to attach file due to an error.", e);
            }
            finally
            {
                if (irn != null && System.Runtime.InteropServices.Marshal.IsComObject(irn))
                {
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(irn);
                }
            }
        }

        /// <summary>
        /// Drops invalid characters instead of replacing them. Example: "A/B:C" becomes "ABC". A
        /// name made only of invalid characters becomes empty.
        /// </summary>
        static string MakeValidFileName(string name)
        {
            StringBuilder validFileNameBuilder = new StringBuilder();
            var invalidFileNameChars = Path.GetInvalidFileNameChars();

            foreach (var c in name)
            {
                if (!invalidFileNameChars.Contains(c))
                {
                    validFileNameBuilder.Append(c);
                }
            }

            return validFileNameBuilder.ToString();
        }

        /// <summary>
        /// Looks the id up among notebooks, sections and pages in the full hierarchy and returns
        /// its name attribute. On an XML parse error it shows an error and returns null.
        /// </summary>
        string GetName(string id)
        {
            string name = null;

            try
            {
                string xmlString;
                _lateBoundOneNoteApp.GetHierarchy("", Constants.HierarchyScope.hsPages, out xmlString);

                XmlDocument xmlDocument = new XmlDocument();
                xmlDocument.LoadXml(xmlString);
                XmlNamespaceManager nameSpaceManager = new XmlNamespaceManager(xmlDocument.NameTable);
                nameSpaceManager.AddNamespace("one", "http://schemas.microsoft.com/office/onenote/2010/onenote");

                XmlNode node = xmlDocument.SelectSingleNode("//one:Notebook[@ID='" + id + "'] | //one:Section[@ID='" + id + "'] | //one:Page[@ID='" + id + "']", nameSpaceManager);
                name = node.Attributes["name"].Value;
            }
            catch (XmlException e)
            {
                OneNoteWindowHelper.ShowError("The plugin was unable to get the name of your notebook.");
                Log.Error("There is a load or parse error in the XML, document remains empty. ", e);
            }

            return name;
        }

        /// <summary>
        /// Removes line breaks, then span open and close tags, keeping their inner text. Example:
        /// "&lt;span style='x'&gt;Hi&lt;/span&gt;" becomes "Hi".
        /// </summary>
        string FilterCDATA(string text)
        {
            text = text.Replace(Environment.NewLine, "");
            return Regex.Replace(text, @"<\s*\/?\s*span\s*.*?>", "");
        }

        /// <summary>
        /// Paths that already start with \\ are returned unchanged. A local-drive path is also
        /// unchanged, because its root resolves to the drive letter itself.
        /// </summary>
        string ResolveToUNC(string pPath)
        {
            if (pPath.StartsWith(@"\\"))
            {
                return pPath;
            }

            string sRootUNC = ResolveToRootUNC(pPath);

            if (pPath.StartsWith(sRootUNC))
            {
                return pPath;
            }
            // Example: with Z: mapped to \\host\share, "Z:\Research\Book" becomes
            // "\\host\share\Research\Book".
            return pPath.Replace(Directory.GetDirectoryRoot(pPath).Substring(0, 2), sRootUNC);
        }

        /// <summary>
        /// Queries WMI for the drive. It returns the drive's provider (UNC) name only when the
        /// drive is a network drive, and otherwise returns the two-character drive letter such as
        /// "C:".
        /// </summary>
        string ResolveToRootUNC(string pPath)
        {
            ManagementObject mo = new ManagementObject();
            string driveLetter = Directory.GetDirectoryRoot(pPath).Substring(0, 2);
            mo.Path = new ManagementPath(string.Format("Win32_LogicalDisk='{0}'", driveLetter));

            //DriveType 4 = Network Drive
            UInt32 driveType = Convert.ToUInt32(mo["DriveType"]);
            string uncRootPath = Convert.ToString(mo["ProviderName"]);

            if (driveType == 4)
            {
                return uncRootPath;
            }
            else
            {
                return driveLetter;
            }
        }

        /// <summary>
        /// When selectedText is true, only selected text, images and files are sent. Otherwise the
        /// whole page is sent.
        /// </summary>
        public void AttachPageText(bool selectedText)
        {
            IRNLauncher irn = null;

            try
            {
                string currentPageId = _lateBoundOneNoteApp.GetCurrentIdFromDepth(Constants.OneNoteDepth.Page);

                string plainText;
                string htmlText;
                List<string> attachments;
                GetContent(currentPageId, selectedText, out plainText, out htmlText, out attachments);

                //assign an instance of IRNLauncher
                irn = new IRNLauncherClass();

                //Set the title of the IRN form
                string title = GetName(currentPageId);
                irn.title = title;
                irn.descriptionHtml = htmlText;
                irn.descriptionPlain = plainText;

                foreach (string attachment in attachments)
                {
                    // Add an attachment to the irn form.
                    irn.attachFile(attachment ?? String.Empty);
                }

                LaunchDialog(irn, Constants.IrnLaunchType.Async);
            }
            catch (System.Runtime.InteropServices.COMException e)
            {
                OneNoteWindowHelper.ShowError("Unable to copy text into the detail form.");
                Log.Error("COM exception trying to call RMS functions or OneNote object model. ", e);
            }
            catch (XmlException e)
            {
                OneNoteWindowHelper.ShowError("Unable to copy text into the detail form.");
                Log.Error("There is a load or parse error in the XML, document remains empty. ", e);
            }
            catch (SystemException e)
            {
                OneNoteWindowHelper.ShowError("Unable to copy text into the detail form.");
                Log.Error("File.ReadAllText() or Directory.CreateDirectory() causing an unhandled exception.", e);
            }
            finally
            {
                if (irn != null && System.Runtime.InteropServices.Marshal.IsComObject(irn))
                {
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(irn);
                }
            }
        }

        /// <summary>
        /// Builds plain text, HTML and attachment paths from a page. The work happens on a pruned
        /// copy of the page placed in tempNote, and that folder is always deleted afterwards.
        /// </summary>
        void GetContent(string currentPageId, bool selectedText, out string plainText, out string htmlText, out List<string> attachments)
        {
            string tempPath = Path.GetTempPath();
            string pageTempPath = tempPath + @"tempNote\";

            try
            {
                XmlDocument xmlDocument = GetXmlDocumentFromPageContent(currentPageId);

                //Name space for list element IDs 
                XmlNamespaceManager nameSpaceManager = new XmlNamespaceManager(xmlDocument.NameTable);
                nameSpaceManager.AddNamespace("one", "http://schemas.microsoft.com/office/onenote/2010/onenote");

                // Order matters: GetAttachments also strips the InsertedFile nodes from the
                // document, so it has to run before the page copy is built from the same document.
                attachments = GetAttachments(xmlDocument, nameSpaceManager, tempPath, selectedText);
                string newPageId = CreateNewPageWithUpdatedXml(xmlDocument, nameSpaceManager, pageTempPath, selectedText);
                // Read after CreateNewPageWithUpdatedXml has pruned the document, so the plain
                // text covers only what survived pruning, such as just the selection when
                // selectedText is set.
                plainText = GetPlainTextString(xmlDocument, nameSpaceManager);
                htmlText = GetHtmlString(newPageId, pageTempPath);
            }
            finally
            {
                // Only the tempNote folder is deleted here. The copied attachments under
                // noteAttachments are left in place because the dialog receives their paths; they
                // are cleared at the start of the next GetAttachments call.
                DeleteTempFolder(pageTempPath);
            }
        }

        XmlDocument GetXmlDocumentFromPageContent(string currentPageId)
        {
            XmlDocument xmlDocument = new XmlDocument();
            string xml;
            _lateBoundOneNoteApp.GetPageContent(currentPageId, out xml, Constants.PageInfo.piAll, Constants.XMLSchema.xs2010);
            xmlDocument.LoadXml(xml);
            return xmlDocument;
        }

        /// <summary>
        /// Copies embedded files to the noteAttachments folder and strips them from the XML. Any
        /// failure is only logged as a warning, and the files collected so far are still returned.
        /// </summary>
        List<string> GetAttachments(XmlDocument xmlDocument, XmlNamespaceManager nameSpaceManager, string tempPath, bool selectedText)
        {
            List<string> attachments = new List<string>();

            try
            {
                // Shared fixed folder: it is wiped and recreated on every call, so the files from
                // the previous call are gone before new copies are made.
                string noteFilePath = tempPath + @"noteAttachments\";

                if (Directory.Exists(noteFilePath))
                {
                    Directory.Delete(noteFilePath, true);
                }

                Directory.CreateDirectory(noteFilePath);

                // With a selection, only InsertedFile nodes that carry a selected attribute are
                // attached.
                string xPathSelectNodes = selectedText ? "*//one:InsertedFile[(@selected)]" : "*//one:InsertedFile";

                foreach (XmlNode node in xmlDocument.SelectNodes(xPathSelectNodes, nameSpaceManager))
                {
                    //We will check if the pathCache is not null because only the embedded attachments will have this attribute.
                    if (node.Attributes["pathCache"] != null)
                    {
                        string nodeFilePath;
                        string path = node.Attributes["pathCache"].Value;
                        if (node.Attributes["preferredName"] != null)
                        {
                            nodeFilePath = noteFilePath + node.Attributes["preferredName"].Value;
                        }
                        else
                        {
                            // Without a preferred name, the cached file's own name is used. The
                            // slice keeps its leading backslash, which is harmless after the
                            // trailing separator of noteFilePath.
                            nodeFilePath = noteFilePath + path.Substring(path.LastIndexOf(@"\"));
                        }
                        // Overwrites any existing copy. Two inserted files with the same preferred
                        // name therefore end up as one file, and the later one wins.
                        File.Copy(path, nodeFilePath, true);

                        // The copy keeps the read-only flag of the cached file, so the flag is
                        // cleared here and the temp folder can be deleted on the next run.
                        FileInfo nodeFile = new FileInfo(nodeFilePath) { IsReadOnly = false };

                        //Another workaround for OneNote2007 attachments (We noticed that in OneNote2007, even if an attachment is happily deleted by
                        //the user, the pathCache doesn't get updated to point to this invalid "attachment". For most cases the file will be 0 kb,
                        //but it still will be uploaded as an attachment, this is a workaround for this issue)
                        if (nodeFile.Length > 0)
                        {
                            attachments.Add(nodeFilePath);
                        }
                    }
                }

                //The InsertedFile xml node might or might not be embedded within an outline. For the oneNote2007 we need to replace
                //the content of the InsertedFile node, so for that, we first try to find the outline where this node might be embedded.
                foreach (XmlNode node in xmlDocument.SelectNodes(@"*//one:InsertedFile", nameSpaceManager))
                {
                    //Only for outlines
                    XmlNode outline = node.ParentNode.Name == "one:OE" ? xmlDocument.SelectSingleNode(@" *//one:Outline[.//one:OE/@objectID='" + node.ParentNode.Attributes["objectID"].Value + @"']", nameSpaceManager) : null;

                    //The inserted file is the only inner content of the outline, so after deleting the inserted node, delete the whole outline node as well.
                    if (outline != null && string.IsNullOrEmpty(outline.InnerText))
                    {
                        // The file was the outline's only content, so the whole outline is
                        // removed.
                        outline.ParentNode.RemoveChild(outline);
                    }
                    //One more valid use case is when we found not null outline node, but the node has some text. In this case, the parent for the InsertedNode will be
                    //the Outline, but we want to remove both nodes (the parent node and the child node)
                    else if (outline != null)
                    {
                        // The OE that wraps the file is removed together with the file. The
                        // outline's other text stays.
                        node.ParentNode.ParentNode.RemoveChild(node.ParentNode);
                    }
                    else
                    {
                        // A file outside any OE is removed on its own.
                        node.ParentNode.RemoveChild(node);
                    }
                }
            }
            catch (Exception e)
            {
                Log.Warn("Unable to attach the embedded attachments to the detail form.", e);
            }

            return attachments;
        }

        /// <summary>
        /// Prunes the page XML, writes it into a new page in a temp notebook at tempPath, and
        /// returns the new page's id. This mutates the document that the caller passed in.
        /// </summary>
        string CreateNewPageWithUpdatedXml(XmlDocument xmlDocument, XmlNamespaceManager nameSpaceManager, string tempPath, bool selectedText)
        {
            //The older version of OneNote (i.e OneNote 2003) does not understand the xml element objectId="" hence need to delete it
            //Removes unique identifiers for page elements. This element is required for synchronization in multi-user solutions.
            //Removing the unique ID means we are creating a new notebook and we will only be referencing the data and not the attributes.
            RemoveAttributes(ref xmlDocument, "objectID");

            //Removes the date and time when a user last saved a change to a page, section, or notebook.
            RemoveAttributes(ref xmlDocument, "lastModifiedTime");

            //Removes the date and time when the page, section, or notebook was created.
            RemoveAttributes(ref xmlDocument, "creationTime");

            //Removes the date and time of conversation and voice recording.
            RemoveAttributes(ref xmlDocument, "dateTime");

            //No need for additional title bar
            RemoveTitleNode(ref xmlDocument, nameSpaceManager, selectedText);
            //Unselected Outline node
            if (selectedText)
            {
                // With a selection, top-level outlines that carry no selected attribute are
                // dropped whole.
                RemoveUnselectedOutlineNode(xmlDocument, nameSpaceManager);
            }

            foreach (XmlNode outline in xmlDocument.SelectNodes("//one:Outline", nameSpaceManager))
            {
                // Meta nodes are removed before the emptiness test, so an outline holding only
                // metadata counts as empty.
                RemoveNodes(outline, ".//one:Meta", nameSpaceManager);

                //Don't want any empty T nodes
                RemoveNodes(outline, ".//one:T[text()='']", nameSpaceManager);

                // Whitespace-only outlines are dropped whole before the table and selection
                // pruning below.
                if (string.IsNullOrEmpty(outline.InnerText.Trim()))
                {
                    outline.ParentNode.RemoveChild(outline);
                }
                else if (outline != null)
                {
                    RemoveEmptyRowsFromAllTables(outline, nameSpaceManager);

                    // The order matters: unselected pieces are removed first, then the empty
                    // children they leave behind, then empty leading and trailing entries, and
                    // finally the outline itself if nothing is left.
                    if (selectedText)
                    {
                        //Take care of unselected child node
                        RemoveNodes(outline, ".//one:T[not(@selected)]", nameSpaceManager);
                        RemoveNodes(outline, ".//one:Image[not(@selected)]", nameSpaceManager);
                        RemoveOtherUnselectedNodes(outline, "Tag", nameSpaceManager);
                        RemoveOtherUnselectedNodes(outline, "List", nameSpaceManager);
                        //Take care of empty child node
                        RemoveEmptyChildNodes(outline, nameSpaceManager);
                        //Take care of empty or unselected top node
                        RemoveTopNodesWithNoInnerText(outline, nameSpaceManager);
                        //Take care of empty or unselected bottom node
                        RemoveBottomNodesWithNoInnerText(outline, nameSpaceManager);
                        //Remove empty out node
                        RemoveEmptyOutlineNode(outline, nameSpaceManager);
                    }
                }
            }

            //Create temporary oneNote page
            Directory.CreateDirectory(tempPath);

            string newNoteBookId;
            // Opens the temp folder as a notebook and a section file inside it, so that the pruned
            // copy becomes a real page that can be published to HTML without touching the user's
            // notebook.
            _lateBoundOneNoteApp.OpenHierarchy(tempPath, null, out newNoteBookId, Constants.CreateFileType.cftNotebook);

            string newSectionId;
            _lateBoundOneNoteApp.OpenHierarchy(tempPath + "tempSection1.one", null, out newSectionId, Constants.CreateFileType.cftSection);

            string newPageId;
            _lateBoundOneNoteApp.CreateNewPage(newSectionId, out newPageId);

            // Retargets the pruned XML at the new blank page, so UpdatePageContent overwrites that
            // page and not the source page.
            xmlDocument.SelectSingleNode("one:Page", nameSpaceManager).Attributes["ID"].Value = newPageId;

            //This will internally update the xyz.one file in our temp folder
            _lateBoundOneNoteApp.UpdatePageContent(xmlDocument.OuterXml);

            return newPageId;
        }

        /// <summary>
        /// With a selection, the title is removed only when it is not selected. Otherwise the title
        /// is always removed.
        /// </summary>
        void RemoveTitleNode(ref XmlDocument xmlDocument, XmlNamespaceManager nameSpaceManager, bool selectedText)
        {
            string titleNodeXypath = selectedText ? "*/one:Title[not(@selected)]" : "//one:Title";
            XmlNode titleNode = xmlDocument.SelectSingleNode(titleNodeXypath, nameSpaceManager);

            if (titleNode != null)
            {
                titleNode.ParentNode.RemoveChild(titleNode);
            }
        }

        void RemoveNodes(XmlNode outline, string node, XmlNamespaceManager nameSpaceManager)
        {
            foreach (XmlNode xmlNode in outline.SelectNodes(node, nameSpaceManager))
            {
                xmlNode.ParentNode.RemoveChild(xmlNode);
            }
        }

        /// <summary>
        /// Tables with only whitespace text are removed. In the other tables, only the
        /// whitespace-only rows are removed.
        /// </summary>
        void RemoveEmptyRowsFromAllTables(XmlNode outline, XmlNamespaceManager nameSpaceManager)
        {
            XmlNodeList tableNodes = outline.SelectNodes(".//one:Table", nameSpaceManager);

            //Iterate the xmnodelist in reverse order instead of doing 2 N2 for loop
            for (int j = tableNodes.Count - 1; j >= 0; j--)
            {
                if (string.IsNullOrEmpty(tableNodes[j].InnerText.Trim()))
                {
                    tableNodes[j].ParentNode.RemoveChild(tableNodes[j]);
                }
                else
                {
                    //Take care of the empty nodes
                    foreach (XmlNode rowNode in tableNodes[j].SelectNodes(".//one:Row", nameSpaceManager))
                    {
                        if (string.IsNullOrEmpty(rowNode.InnerText.Trim()))
                        {
                            rowNode.ParentNode.RemoveChild(rowNode);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Strips the named attribute from every element in the document, whatever its namespace.
        /// </summary>
        static void RemoveAttributes(ref XmlDocument xmlDocument, string attributeName)
        {
            foreach (XmlNode node in xmlDocument.SelectNodes("//*[" + "@" + attributeName + "]"))
            {
                node.Attributes.Remove(node.Attributes[attributeName]);
            }
        }

        void RemoveUnselectedOutlineNode(XmlDocument xmlDocument, XmlNamespaceManager nameSpaceManager)
        {
            foreach (XmlNode notebookNode in xmlDocument.SelectNodes("*/one:Outline[not(@selected)]", nameSpaceManager))
            {
                notebookNode.ParentNode.RemoveChild(notebookNode);
            }
        }

        /// <summary>
        /// For OEs that contain the given element type: an OE with no text is removed, and an OE
        /// with no direct T child loses its direct element of that type.
        /// </summary>
        void RemoveOtherUnselectedNodes(XmlNode outline, string nodeType, XmlNamespaceManager nameSpaceManager)
        {
            XmlNodeList taggedListNodes = outline.SelectNodes("*//one:OE[.//one:" + nodeType + "]", nameSpaceManager);

            //Iterate the xmnodelist in reverse order instead of doing 2 N2 for loop
            for (int j = taggedListNodes.Count - 1; j >= 0; j--)
            {
                if (string.IsNullOrEmpty(taggedListNodes[j].InnerText.Trim()))
                {
                    taggedListNodes[j].ParentNode.RemoveChild(taggedListNodes[j]);
                }

                //A list will have a child node of T, so a node without the child node T will mean this is not tagged. remove it
                if (taggedListNodes[j].SelectSingleNode("./one:T", nameSpaceManager) == null)
                {
                    var childNode = taggedListNodes[j].SelectSingleNode("./one:" + nodeType, nameSpaceManager);
                    if (childNode != null)
                    {
                        taggedListNodes[j].RemoveChild(childNode);
                    }
                }
            }
        }

        void RemoveEmptyChildNodes(XmlNode outline, XmlNamespaceManager nameSpaceManager)
        {
            XmlNodeList childrenNodes = outline.SelectNodes("*//one:OEChildren", nameSpaceManager);
            //Iterate the xmnodelist in revers order instead of doing 2 N2 for loop
            for (int j = childrenNodes.Count - 1; j >= 0; j--)
            {
                if (!childrenNodes[j].HasChildNodes)
                {
                    childrenNodes[j].ParentNode.RemoveChild(childrenNodes[j]);
                }
            }
        }

        //After removing unselected and empty nodes, it might still have nodes which are empty or has the &nbsp char, this takes care of such top nodes
        void RemoveTopNodesWithNoInnerText(XmlNode outline, XmlNamespaceManager nameSpaceManager)
        {
            // Only direct OEs of the outline's top OEChildren are checked. Example: [empty, empty,
            // "x", empty] loses the first two entries; the trailing empty entry is left for
            // RemoveBottomNodesWithNoInnerText.
            XmlNodeList childrenNodes = outline.SelectNodes("./one:OEChildren/one:OE", nameSpaceManager);

            //Iterate the xmnodelist in normal order instead of doing 2 N2 for loop
            for (int j = 0; j < childrenNodes.Count; j++)
            {
                if (string.IsNullOrEmpty(childrenNodes[j].InnerText.Trim()))
                {
                    childrenNodes[j].ParentNode.RemoveChild(childrenNodes[j]);
                }
                //We only check the top node, if its not empty, we do not need to continue doing the loop anymore
                else
                {
                    break;
                }
            }
        }

        //After removing unselected and empty nodes, it might still have nodes which are empty or has the &nbsp char, this takes care of such bottom nodes
        void RemoveBottomNodesWithNoInnerText(XmlNode outline, XmlNamespaceManager nameSpaceManager)
        {
            // Mirror of the top pass. It removes trailing text-less OEs and stops at the last one
            // that has text.
            XmlNodeList childrenNodes = outline.SelectNodes("./one:OEChildren/one:OE", nameSpaceManager);

            //Iterate the xmnodelist in reverse order instead of doing 2 N2 for loop
            for (int j = childrenNodes.Count - 1; j >= 0; j--)
            {
                if (String.IsNullOrEmpty(childrenNodes[j].InnerText.Trim()))
                {
                    childrenNodes[j].ParentNode.RemoveChild(childrenNodes[j]);
                }
                //We only check the bottom node, if its not empty, we do not need to continue doing the loop anymore
                else
                {
                    break;
                }
            }
        }

        /// <summary>
        /// Unlike the earlier check in CreateNewPageWithUpdatedXml, this one does not trim, so an
        /// outline holding only whitespace is kept.
        /// </summary>
        void RemoveEmptyOutlineNode(XmlNode xmlNode, XmlNamespaceManager nameSpaceManager)
        {
            if (String.IsNullOrEmpty(xmlNode.InnerText))
            {
                xmlNode.ParentNode.RemoveChild(xmlNode);
            }
        }

        string GetPlainTextString(XmlDocument xmlDocument, XmlNamespaceManager nameSpaceManager)
        {
            StringBuilder builder = new StringBuilder();
            foreach (XmlNode node in xmlDocument.SelectNodes("//one:T", nameSpaceManager))
            {
                builder.Append(FilterCDATA(node.InnerText));
                builder.Append("<br/>");
            }

            //This is a weird way of doing things, but basically, OneNote's... HtmlDecode was double decode
            //e.g. we will have a text of &amp;, what we need as an output is for it to decode it to & but it decodes it to &amp;
            //so instead of doing decoding after replacing <br/> with \n, we do it the other way round and it works the right way.
            return WebUtility.HtmlDecode(builder.ToString()).Replace("<br/>", "\n");
        }

        /// <summary>
        /// Publishes the pruned page to Output.htm in tempPath. Image paths in that HTML are
        /// relative to tempPath, which ConvertImageSourceToDataUri relies on.
        /// </summary>
        string GetHtmlString(string pageId, string tempPath)
        {
            string tempHtmlFile = tempPath + "Output.htm";
            _lateBoundOneNoteApp.Publish(pageId, tempHtmlFile, Constants.PublishFormat.pfHTML);
            string htmlText = File.ReadAllText(tempHtmlFile);

            HtmlDocument document = new HtmlDocument();

            //File.ReadAllText() in above function has already converted the bytes to characters. 
            //Allowing html agility to use any encoding choice at this point causes a misinterpretation of the text chars to the wrong encoding which can cause them to display incorrectly.
            //The following will just loads the result returned from File.ReadAllText() as it has already done all the encoding work for rest of chain.
            document.LoadHtml(htmlText);

            // The list margins are fixed first, then the blank leading paragraph and the trailing
            // paragraph are removed, and images are inlined last.
            document = FixStylingInHtmlDocument(document);
            document = RemoveSignatureAndBlankTitle(document);
            return ConvertImageSourceToDataUri(document, tempPath);
        }

        /// <summary>
        /// Removes the container of the first paragraph when its text is exactly "&amp;nbsp;", and
        /// always removes the container of the last paragraph.
        /// </summary>
        HtmlDocument RemoveSignatureAndBlankTitle(HtmlDocument htmlDocument)
        {
            HtmlNodeCollection paraTags = htmlDocument.DocumentNode.SelectNodes("//p");

            int lastIndex = paraTags.Count - 1;

            if (paraTags[0].InnerText == "&nbsp;")
            {
                paraTags[0].ParentNode.ParentNode.RemoveChild(paraTags[0].ParentNode);
            }

            // Always removes the container of the final paragraph, without checking its text.
            paraTags[lastIndex].ParentNode.ParentNode.RemoveChild(paraTags[lastIndex].ParentNode);

            return htmlDocument;
        }

        HtmlDocument FixStylingInHtmlDocument(HtmlDocument document)
        {
            HtmlNodeCollection ols = document.DocumentNode.SelectNodes("//ol");
            HtmlNodeCollection uls = document.DocumentNode.SelectNodes("//ul");

            ReduceLeftMarginBullets(ols);
            ReduceLeftMarginBullets(uls);

            return document;
        }

        /// <summary>
        /// A null collection means the document has no lists of that kind.
        /// </summary>
        void ReduceLeftMarginBullets(HtmlNodeCollection nodes)
        {
            if (nodes == null)
            {
                return;
            }

            foreach (HtmlNode listNode in nodes)
            {
                //extract the style attributes from the node
                string styleAttributes = listNode.GetAttributeValue("style", null);

                //get the margin-left style value pair
                string marginValuePair = styleAttributes.Split(';').FirstOrDefault(x => x.Contains("margin-left"));

                if (marginValuePair != null)
                {
                    //If we have a margin attribute, reduce the margin to 0.1 of it.
                    string originalMargin = marginValuePair.Split(':')[1].Replace("in", "");
                    // Worked example: "margin-left:0.5in" gives originalMargin "0.5" and newMargin
                    // 0.05. The text "margin-left:0.5" is replaced by "margin-left:0.05", so the
                    // unit suffix stays and the result is "margin-left:0.05in". InvariantCulture
                    // keeps the decimal point a dot on every locale.
                    double newMargin = Convert.ToDouble(originalMargin, CultureInfo.InvariantCulture) / 10;

                    //Recreate the original pair
                    string originalmarginValuePair = "margin-left:" + originalMargin;

                    //recreated the new pair
                    string newMarginValuePair = "margin-left:" + newMargin.ToString(CultureInfo.InvariantCulture);

                    //set the new value for the marginValuePair
                    listNode.SetAttributeValue("style", styleAttributes.Replace(originalmarginValuePair, newMarginValuePair));
                }
            }
        }

        /// <summary>
        /// Inlines each image that exists on disk as a base64 data URI, so the HTML carries no
        /// links to temp files that are deleted afterwards. Any failure is only logged, and the
        /// document is returned as it stands.
        /// </summary>
        string ConvertImageSourceToDataUri(HtmlDocument document, string tempPath)
        {
            try
            {
                foreach (HtmlNode image in document.DocumentNode.SelectNodes("//img"))
                {
                    //Replace '/' to '\'
                    string imagePath = tempPath + image.Attributes["src"].Value.Replace("/", @"\");

                    if (File.Exists(imagePath))
                    {
                        //create the mimeType.
                        string mimeType = MimeMapping.GetMimeMapping(imagePath);

                        //b64 encoding
                        string base64Bitmap = System.Convert.ToBase64String(File.ReadAllBytes(imagePath));

                        //create the dataUri
                        string dataUri = @"data:" + mimeType + @";base64," + base64Bitmap;

                        //replace with new data uri for HTML agility pack to export
                        image.SetAttributeValue("src", dataUri);
                    }
                }
            }
            catch (Exception e)
            {
                Log.Warn("Unable to attach the image to the detail form.", e);
            }

            //Rewrite the fixed document back to HTML code
            return document.DocumentNode.WriteTo();
        }

        /// <summary>
        /// Failures while deleting are shown to the user and logged, never thrown, so cleanup
        /// cannot hide the outcome of the main operation.
        /// </summary>
        static void DeleteTempFolder(string tempPath)
        {
            if (Directory.Exists(tempPath))
            {
                try
                {
                    Directory.Delete(tempPath, true);
                }
                catch (Exception e)
                {
                    OneNoteWindowHelper.ShowError("There was an error while deleting the temporary folder.");
                    Log.Error("There was an error while deleting the temporary folder.", e);
                }
            }
        }
    }
}
