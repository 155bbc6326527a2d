using DMInterfaces.Pitchbook.Models.PrimitivesApi;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace DMInterfaces.Pitchbook
{
    /// <summary>
    /// Global Pitchbook interface definition.
    /// </summary>
    public interface IDMPreslinkPptPitchbookiGlobal
    {
        /// <summary>
        /// Refreshes the contents of designated shapes.
        /// </summary>
        /// <param name="shapes">Shapes to refresh link to the file.</param>
        /// <param name="options">Shapes refresh options.</param>
        RefreshShapeLinksResult UpdateLinkItemsForOIRemote(ShapeRef[] shapes, RefreshShapeLinksOptions options);

        /// <summary>
        /// Gets the current availability of the Excel process.
        /// </summary>
        ExcelProcessState GetExcelAvailability();

        /// <summary>
        /// Triggers refresh of the specified shape in the currently selected PowerPoint presentation.
        /// If there are multiple shapes selected, the refresh will be triggered only on the primary(first) selected shape.
        /// </summary>
        void UpdateShape();

        /// <summary>
        /// Switch active sheet in a workbook.
        /// </summary>
        /// <param name="shape">Shape that has to be switched to a selected sheet.</param>
        /// <param name="selectedComponent">Sheet name that should be the source for the shape.</param>
        ShapeRef[] SwitchSmartComponent(ShapeRef shape, string selectedComponent);

        /// <summary>
        /// Obtain metadata about the source image linked to the shape. If the linked
        /// image is not from local local file system or the document API.
        /// </summary>
        /// <param name="shapeRef">The destination shape of the linked image.</param>
        /// <param name="openPresentationId">The destination shape presentation Id of the shape.</param>
        /// <returns>Image linking information.</returns>
        PresLinkFileContent[] GetPresLinkInfoForShape(ShapeRef shapeRef, string openPresentationId);

        /// <summary>
        /// Reads byte content from a local file from the users local file system.
        /// </summary>
        /// <param name="folderPath">Local file folder path.</param>
        /// <param name="fileName">Local file selected file name within the file path.</param>
        /// <param name="fileUID">File GUID if it is currently open in Pitchbook.</param>
        byte[] ReadPresLinkFileBytes(string folderPath, string fileName, string fileUID);

        /// <summary>
        /// Inserts the slides into the Pitchbook application object.
        /// </summary>
        /// <param name="base64String">Base64 string encoded from a Microsoft Office PowerPoint which contains slides to be inserted into Pitchbook.</param>
        /// <param name="options">Options definition for PowerPoint slides insert.</param>
        Task InsertPitchbookPowerPointSlidesFromBase64Async(string base64String, InsertPitchbookPowerPointSlidesOptions options);


        /// <summary>
        /// Inserts the slides into the Pitchbook application object using the given destination slide and destination presentation.
        /// 
        /// This method should be wrap inside the overall 'Clipboard Retry' logic.
        /// </summary>
        /// <param name="base64String">Base64 string encoded from a Microsoft Office PowerPoint which contains slides to be inserted into Pitchbook.</param>
        /// <param name="targetSlideId">Unique ID of the destination slide where slides will be inserted in the PowerPoint Presentation at the current index. If left blank or null
        /// the slide will be inserted at the end of the presentation.</param>
        /// <param name="targetPresentationFullName">Target PowerPoint presentation where the slides will be inserted.
        /// This parameter only supports opened PowerPoint documents,which can be obtained by Pitchbook.&lt;VBA&gt; or the C# GetActivePresentation; AppMethods.</param>
        /// <returns>Returns collection of slide info inserted into Pitchbook.</returns>
        Task<IReadOnlyList<InsertedSlideInfo>> InsertPowerPointSlidesFromBase64Async(string base64String, string targetSlideId, string targetPresentationFullName);

        /// <summary>
        /// Inserts the slides into the Pitchbook application object using the given destination slide and destination presentation.
        /// The content formatting will use the source content.
        /// 
        /// This method should be wrap inside the overall 'Clipboard Retry' logic.
        /// </summary>
        /// <param name="base64String">Base64 string encoded from a Microsoft Office PowerPoint which contains slides to be inserted into Pitchbook.</param>
        /// <param name="targetSlideId">Unique ID of the destination slide where slides will be inserted in the PowerPoint Presentation at the current index. If left blank or null
        /// the slide will be inserted at the end of the presentation.</param>
        /// <param name="targetPresentationFullName">Target PowerPoint presentation where the slides will be inserted.
        /// This parameter only supports opened PowerPoint documents,which can be obtained by Pitchbook.&lt;VBA&gt; or the C# GetActivePresentation; AppMethods.</param>
        /// <returns>Returns collection of slide info inserted into Pitchbook.</returns>
        Task<IReadOnlyList<InsertedSlideInfo>> InsertPowerPointSlidesFromBase64WithSourceFormattingAsync(string base64String, string targetSlideId, string targetPresentationFullName);

        /// <summary>
        /// Gets the selected shapes in the active window, if shapes are not selected, pass shapeId parameter to get shape.
        /// </summary>
        /// <returns>SelectedPowerPoint shapes.</returns>
        IEnumerable<IPowerPointShapeInfo> GetSelectedShapes();

        // The commands PowerPoint's add-in (051 iGlobal) runs for its menus and shape tools.
        bool LicenseCheck();

        void DMMenuState();

        void UpdateSmartComponentDynamicMenu();

        void ReplaceSmartComponent(string vTag);

        void UpdateSlideAssistantDynamicMenu();

        void ImportGroupFromXLAsPicture();

        void PickupFormats();

        void ApplyBulletTemplate(string vShapeName);

        void OpenPreslinkColorSettings();

        void EditSettings();

        void ToggleBlackFontsSetting();

        void ImportCSV(string csv);

        object GetLinkedItems(Microsoft.Office.Interop.PowerPoint.Shape vShape);

        void GetShapesAndSwapTopAndLeftPositions();

        void GetShapesAndSwapCenterPositions();

        void GetShapesAndSwapPositionAndSize();

        void GetShapesAndShiftTopLeftPositions();

        void GetShapesAndShiftCenterPositions();

        void GetTombstonesAndShiftCenterPositions();

        void AlignShapesToTable();

        void AlignShapesToChart();

        void AutoFormatShapesToGrid();

        void StackShapesUp();

        void StackShapesDown();

        void StackShapesRight();

        void StackShapesLeft();

        void LaunchPitchly();

        void InsertLogos();

        void UpdateLogos();

        void UpdateAllLogos();

        void GetPlaceholderToPitchlyExport(System.Action<IPowerPointShapeInfo> placeholderSelectedHandler);

        DMInterfaces.Pitchly.IPitchlyViewModel CreatePitchlyControlViewModel();

        void PitchFlair();

        void SmartPaste();

        void ReslideSelectedShapes(string newContent);
    }
}
