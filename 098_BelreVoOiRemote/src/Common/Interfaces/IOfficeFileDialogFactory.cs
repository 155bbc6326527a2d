using Microsoft.Office.Core;

namespace BelreVo.OiRemote.Common.Interfaces
{
    /// <summary>
    /// Creates a <see cref="FileDialog"/> wrapper over the Excel FileDialog.
    /// </summary>
    public interface IOfficeFileDialogFactory
    {
        /// <summary>
        /// Creates a <see cref="FileDialog"/> over the Excel FileDialog object. This uses the
        /// Excel application that is already created during COI sidebar instantiation to create
        /// the FileDialog.
        /// </summary>
        /// <param name="dialogType">The type of dialog, e.g. MsoFileDialogType.msoFileDialogOpen</param>
        /// <returns>A <see cref="FileDialog"/></returns>
        FileDialog Create(MsoFileDialogType dialogType);
    }
}
