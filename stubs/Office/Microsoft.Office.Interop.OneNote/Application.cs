// Stands in for Office (OneNote): the application, and the class that `new Application()` and
// CreateObject("OneNote.Application") make. Like OneNote, which runs once, every instance works on
// the one set of notebooks: those of stubs/data/OneNote/notebooks.xml, kept in OneNote's XML (2010
// schema). Published files hold the pages' text (HTML: a paragraph a line); nothing is rendered.
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Xml.Linq;

[assembly: AssemblyVersion("16.0.0.0")]

namespace Microsoft.Office.Interop.OneNote
{
    [ComImport, Guid("452AC71A-B655-4967-A208-A4CC39DD7949")]
    public interface IApplication
    {
        Windows Windows { get; }
        void GetHierarchy(string bstrStartNodeID, HierarchyScope hsScope, out string pbstrHierarchyXmlOut, XMLSchema xsSchema);
        void OpenHierarchy(string bstrPath, string bstrRelativeToObjectID, out string pbstrObjectID, CreateFileType cftIfNotExist);
        void CreateNewPage(string bstrSectionID, out string pbstrPageID);
        void GetPageContent(string bstrPageID, out string pbstrPageXmlOut, PageInfo pageInfoToExport, XMLSchema xsSchema);
        void UpdatePageContent(string bstrPageChangesXmlIn, DateTime dateExpectedLastModified, XMLSchema xsSchema);
        void Publish(string bstrHierarchyID, string bstrTargetFilePath, PublishFormat pfPublishFormat);
    }

    [ComImport, Guid("D7FAC39E-7FF1-49AA-98CF-A1DDD316337E"), CoClass(typeof(ApplicationClass))]
    public interface Application : IApplication
    {
    }

    [ProgId("OneNote.Application"), ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class ApplicationClass : Application
    {
        internal static readonly XNamespace One = "http://schemas.microsoft.com/office/onenote/2010/onenote";
        private static readonly object Lock = new object();
        private static XElement _notebooks;
        private static int _made;

        public ApplicationClass()
        {
            lock (Lock)
            {
                if (_notebooks == null)
                    _notebooks = XElement.Load(Path.Combine(DataDirectory, "notebooks.xml"));
            }
        }

        public string Name => "Microsoft OneNote";
        public string Version => "16.0";
        public Windows Windows => new WindowsClass(this);

        /// <summary>The notebooks, sections and pages down to the scope, from the node (all notebooks when empty);
        /// pages without their content.</summary>
        public void GetHierarchy(string bstrStartNodeID, HierarchyScope hsScope, out string pbstrHierarchyXmlOut, XMLSchema xsSchema)
        {
            lock (Lock)
            {
                var start = string.IsNullOrEmpty(bstrStartNodeID) ? _notebooks : Find(bstrStartNodeID);
                var copy = new XElement(start);
                string[] hierarchy = { "Notebook", "SectionGroup", "Section", "Page" };
                copy.Descendants().Where(e => !hierarchy.Contains(e.Name.LocalName)).Remove();
                switch (hsScope)
                {
                    case HierarchyScope.hsSelf:
                        copy.Elements().Remove();
                        break;
                    case HierarchyScope.hsChildren:
                        copy.Elements().Elements().Remove();
                        break;
                    case HierarchyScope.hsNotebooks:
                        copy.Descendants().Where(e => e.Name.LocalName != "Notebook").Remove();
                        break;
                    case HierarchyScope.hsSections:
                        copy.Descendants(One + "Page").Remove();
                        break;
                }
                // The schema argument is ignored, so the XML always comes out in the 2010
                // namespace it is stored in, whereas OneNote writes it in the schema the caller
                // asks for.
                pbstrHierarchyXmlOut = copy.ToString();
            }
        }


        /// <summary>Opens the notebook (a folder) or section (a .one file) at the path, made when it does
        /// not exist and the file type allows it.</summary>
        public void OpenHierarchy(string bstrPath, string bstrRelativeToObjectID, out string pbstrObjectID, CreateFileType cftIfNotExist)
        {
            lock (Lock)
            {
                // The path is matched exactly as given and bstrRelativeToObjectID is never read,
                // so a relative path that OneNote would resolve against that object is not found
                // here.
                var found = _notebooks.Descendants().FirstOrDefault(e => (string)e.Attribute("path") == bstrPath);
                if (found == null)
                {
                    if (cftIfNotExist == CreateFileType.cftNone)
                        throw new COMException("The path does not exist: " + bstrPath);
                    string name = Path.GetFileNameWithoutExtension(bstrPath.TrimEnd('\\', '/').Replace('\\', '/'));
                    found = new XElement(One + (cftIfNotExist == CreateFileType.cftSection ? "Section" : "Notebook"),
                        new XAttribute("name", name), new XAttribute("ID", NewId()), new XAttribute("path", bstrPath));
                    var parent = cftIfNotExist == CreateFileType.cftSection
                        ? _notebooks.Elements(One + "Notebook").LastOrDefault(n => bstrPath.StartsWith((string)n.Attribute("path"))) ?? _notebooks
                        : _notebooks;
                    // Only the in-memory tree gains the new element; unlike OneNote, no folder or
                    // .one file is created on disk.
                    parent.Add(found);
                }
                pbstrObjectID = (string)found.Attribute("ID");
            }
        }

        public void CreateNewPage(string bstrSectionID, out string pbstrPageID)
        {
            lock (Lock)
            {
                var section = Find(bstrSectionID);
                if (section.Name != One + "Section")
                    throw new COMException("Pages are made in sections: " + bstrSectionID);
                pbstrPageID = NewId();
                section.Add(new XElement(One + "Page", new XAttribute("ID", pbstrPageID), new XAttribute("name", "Untitled page"),
                    new XElement(One + "Title", new XElement(One + "OE", new XElement(One + "T", "")))));
            }
        }

        public void GetPageContent(string bstrPageID, out string pbstrPageXmlOut, PageInfo pageInfoToExport, XMLSchema xsSchema)
        {
            lock (Lock)
            {
                var page = Find(bstrPageID);
                if (page.Name != One + "Page")
                    throw new COMException("No page " + bstrPageID);
                // pageInfoToExport and the schema are ignored: the stored page comes back whole,
                // where OneNote adds binary data and selection marks only as that argument asks.
                pbstrPageXmlOut = new XDocument(new XElement(page)).ToString();
            }
        }

        /// <summary>Puts the page XML in place of the page its ID names.</summary>
        public void UpdatePageContent(string bstrPageChangesXmlIn, DateTime dateExpectedLastModified, XMLSchema xsSchema)
        {
            lock (Lock)
            {
                var changed = XElement.Parse(bstrPageChangesXmlIn);
                var page = Find((string)changed.Attribute("ID"));
                // The XML given replaces the whole page and dateExpectedLastModified is never
                // checked, where OneNote merges only the elements sent and fails if the page
                // changed after that date.
                page.ReplaceWith(changed);
            }
        }

        /// <summary>Writes the notebook, section or page to the file: HTML with a paragraph a line of text,
        /// in every other format the text.</summary>
        public void Publish(string bstrHierarchyID, string bstrTargetFilePath, PublishFormat pfPublishFormat)
        {
            string[] lines;
            lock (Lock)
            {
                lines = Find(bstrHierarchyID).Descendants(One + "T").Select(t => t.Value).ToArray();
            }
            if (pfPublishFormat == PublishFormat.pfHTML || pfPublishFormat == PublishFormat.pfMHTML)
            {
                var html = new StringBuilder("<html><body>");
                foreach (var line in lines)
                    html.Append("<div><p>").Append(line.Length == 0 ? "&nbsp;" : line).Append("</p></div>");
                html.Append("<div><p>Created with Microsoft OneNote</p></div></body></html>");
                File.WriteAllText(bstrTargetFilePath, html.ToString());
            }
            else
            {
                File.WriteAllLines(bstrTargetFilePath, lines);
            }
        }

        internal static XElement Find(string id)
        {
            lock (Lock)
            {
                return _notebooks.Descendants().FirstOrDefault(e => (string)e.Attribute("ID") == id)
                       ?? throw new COMException("The object ID does not exist: " + id);
            }
        }

        /// <summary>The object being viewed at the depth (Notebook, Section or Page); null when none is.</summary>
        internal static string Viewed(string kind)
        {
            lock (Lock)
            {
                return (string)_notebooks.Descendants(One + kind).FirstOrDefault(e => (string)e.Attribute("isCurrentlyViewed") == "true")?.Attribute("ID");
            }
        }

        private static string NewId() => "{" + Guid.NewGuid().ToString().ToUpperInvariant() + "}{1}{B0}" + ++_made;

        /// <summary>BELREVO_STUB_DATA names the data folder, else the first stubs/data above the running program.</summary>
        private static string DataDirectory
        {
            get
            {
                var root = Environment.GetEnvironmentVariable("BELREVO_STUB_DATA");
                for (var dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory); string.IsNullOrEmpty(root) && dir != null; dir = dir.Parent)
                {
                    var candidate = Path.Combine(dir.FullName, "stubs", "data");
                    if (Directory.Exists(candidate))
                        root = candidate;
                }
                return Path.Combine(root ?? string.Empty, "OneNote");
            }
        }
    }
}
