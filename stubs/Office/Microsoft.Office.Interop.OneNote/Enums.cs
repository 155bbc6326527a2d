// Stands in for Office (OneNote): the enumerations of its object model.
namespace Microsoft.Office.Interop.OneNote
{
    public enum HierarchyScope
    {
        hsSelf = 0,
        hsChildren = 1,
        hsNotebooks = 2,
        hsSections = 3,
        hsPages = 4
    }

    /// <summary>
    /// Unlike the OneNote library, this stub defines no xsCurrent member, which the library sets
    /// equal to xs2013.
    /// </summary>
    public enum XMLSchema
    {
        xs2007 = 0,
        xs2010 = 1,
        xs2013 = 2
    }

    public enum PageInfo
    {
        piBasic = 0,
        piBinaryData = 1,
        piSelection = 2,
        piBinaryDataSelection = 3,
        piFileType = 4,
        piBinaryDataFileType = 5,
        piSelectionFileType = 6,
        piAll = 7
    }

    public enum PublishFormat
    {
        pfOneNote = 0,
        pfOneNotePackage = 1,
        pfMHTML = 2,
        pfPDF = 3,
        pfXPS = 4,
        pfWord = 5,
        pfEMF = 6,
        pfHTML = 7,
        pfOneNote2007 = 8
    }

    public enum CreateFileType
    {
        cftNone = 0,
        cftNotebook = 1,
        cftFolder = 2,
        cftSection = 3
    }
}
