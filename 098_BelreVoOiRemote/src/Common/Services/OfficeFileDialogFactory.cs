/*
 * Wraps a Word, Excel or PowerPoint interop Application and returns that host's FileDialog for a
 * requested dialog type. The constructor rejects null and every other object, so Create only has
 * to choose among the three accepted types.
 */
using System;
using BelreVo.OiRemote.Common.Interfaces;
using Microsoft.Office.Core;
using Excel = Microsoft.Office.Interop.Excel;
using PowerPoint = Microsoft.Office.Interop.PowerPoint;
using Word = Microsoft.Office.Interop.Word;

namespace BelreVo.OiRemote.Common.Services
{
    /// <inheritdoc/>
    public class OfficeFileDialogFactory : IOfficeFileDialogFactory
    {
        private readonly object _officeApp;
        
        public OfficeFileDialogFactory(object officeApp)
        {
            if (officeApp == null)
            {
                throw new ArgumentNullException(nameof(officeApp));
            }
            
            // Only these three interop types are accepted. Adding a host means changing this check
            // and the switch in Create together.
            if (!(officeApp is Word.Application) && !(officeApp is Excel.Application) && !(officeApp is PowerPoint.Application))
            {
                throw new ArgumentException("The provided officeApp was not an expected Microsoft.Office.Interop Application type", nameof(officeApp));
            }
            
            _officeApp = officeApp;
        }
        
        /// <inheritdoc/>
        public FileDialog Create(MsoFileDialogType dialogType)
        {
            // Each arm calls the same FileDialog indexer on its own interop type. The default arm
            // is reached only if the stored object is none of the three.
            return _officeApp switch
            {
                Word.Application wordApp => wordApp.FileDialog[dialogType],
                Excel.Application excelApp => excelApp.FileDialog[dialogType],
                PowerPoint.Application pptApp => pptApp.FileDialog[dialogType],
                _ => throw new InvalidOperationException(
                    "The provided officeApp was not an expected Microsoft.Office.Interop Application type")
            };
        }
    }
}
