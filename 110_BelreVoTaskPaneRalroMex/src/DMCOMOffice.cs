#region Namespace Imports

using System;
using System.Collections.Generic;
using System.Reflection;

using DMInterfaces;
using DMInterfaces.Pitchly;

using BelreVo.TaskPane.Lib;

using IVsoWindow = Microsoft.Office.Interop.Excel.Workbook;

using DMFactory;
using System.Linq;
using BelreVo.Utilities.Office.Excel;

#endregion

namespace BelreVo.TaskPane.RalroMex
{
    /// <summary> DMCOMOffice </summary>
    public class DMCOMOffice : IDmPresLinkPptIGlobal
    {
        private Type DMCoiCom_DMCoiLib = Factory.GetCoiLibType();

        private Type DMCOMOffice_iCOMOffice = Factory.GetRensaLorDispatcherType();

        /// <summary> Initializes a new instance of the <see cref="DMCOMOffice" /> class. </summary>
        public DMCOMOffice()
        {
            try
            {
                //If we are not connected to DM, then this will throw an exception (and this is as it should be)
                object coiLib = Activator.CreateInstance(DMCoiCom_DMCoiLib);
                // If this fails, _myObj stays null and every member below becomes a no-op or
                // throws InvalidOperationException; IsConnected reports that state.
                _myObj = ((dynamic)coiLib).GetDMCoiHandler(Globals.OfficeApp, true);
            }
            catch (Exception x)
            {
                TPLogger.Error(x);
            }
        }

        #region IDMCOMOffice Members

        public List<object> DMXLinkExportLinkInfoFromWkb()
        {
            return this.DMXLinkExportLinkInfoFromWkb(null);
        }

        public List<object> DMXLinkExportLinkInfoFromWkb(IVsoWindow Wkb)
        {
            try
            {
                //ignore links when in editing mode, there seems to be a bug in DM88 that returns the previous cell link
                //when we request links in edit mode
                if (((ExcelApplication)Globals.ExcelApplication).IsInEditMode)
                {
                    return null; //failing out here has no negative effect on consumer of this method
                }

                if (_myObj != null)
                {
                    // Wkb may be null, which is what the parameterless overload passes through to
                    // the handler.
                    var parameters = new object[] { Wkb };

                    // Get the object returned by the host object member
                    var returnObject = this.DMCOMOffice_iCOMOffice.InvokeMember(
                            "DMXLinkExportLinkInfoFromWkb", BindingFlags.InvokeMethod, null, _myObj, parameters);

                    if (returnObject != null)
                    {
                        /* RalroMex 8.6 returns ILinkedItemPiece list.
                         * Need to convert it to Object list since converting in consumer of this method will throw
                         * run time error
                         */
                        if (returnObject is List<ILinkedItemPiece>)
                        {
                            // Several return shapes are accepted: a generic list, a Visual Basic
                            // Collection, or a VBA interop collection. Anything else ends in a
                            // logged null from the object overload.
                            return (returnObject as List<ILinkedItemPiece>).Cast<object>().ToList();
                        }
                        if (!(returnObject is Microsoft.VisualBasic.Collection collection))
                        {
                            // The object overload casts to the interop VBA Collection type and
                            // returns null if the result is not one.
                            return Utilities.ConvertVbaCollectionToObjectList(returnObject);
                        }

                        return Utilities.ConvertVbaCollectionToObjectList(collection);
                    }
                }

                return null;
            }
            catch (Exception exc)
            {
                TPLogger.Error(exc);
                return null; //failing out here has no negative effect on consumer of this method
            }
        }

        public void XLinkEditSource(int partPosition, int partIndex)
        {
            try
            {
                if (_myObj != null)
                {
                    var parameters = new object[] { partPosition, partIndex };

                    // Invoke the 'XLinkEditSource' member of the host object was found earlier.
                    _ = this.DMCOMOffice_iCOMOffice.InvokeMember(
                            "XLinkEditSource", BindingFlags.InvokeMethod, null, _myObj, parameters);
                }
            }
            catch (Exception exc)
            {
                TPLogger.Error(exc);
            }
        }

        public IPitchlyViewModel CreatePitchlyControlViewModel()
        {
            // check if COI handler was found
            if (_myObj == null)
            {
                // Unlike the other members, both presentation methods throw instead of logging, so
                // callers must catch InvalidOperationException.
                throw new InvalidOperationException("Failed to handle Pitchly export as the PowerPoint COI handler was not found.");
            }

            try
            {
                // will throw if PowerPoint is not open
                dynamic global = GetPresLinkPptIGlobal(_myObj);

                // create view model for Pitchly control
                return global.CreatePitchlyControlViewModel();
            }
            catch (Exception e)
            {
                // All failures, including a missing PowerPoint, are wrapped so callers see only
                // one exception type, with the cause in InnerException.
                throw new InvalidOperationException("Failed to invoke DMPresLinkPPT.iGlobalExternal.CreatePitchlyControlViewModel", e);
            }
        }

        public void GetPlaceholderToPitchlyExport(Action<DMInterfaces.Pitchbook.IPowerPointShapeInfo> placeholderSelectedHandler)
        {
            // check if COI handler was found
            if (_myObj == null)
            {
                throw new InvalidOperationException("Failed to handle Pitchly export as the PowerPoint COI handler was not found.");
            }

            try
            {
                // will throw if PowerPoint is not open
                dynamic global = GetPresLinkPptIGlobal(_myObj);

                // get a placeholder for Pitchly export
                global.GetPlaceholderToPitchlyExport(placeholderSelectedHandler);
            }
            catch (Exception e)
            {
                throw new InvalidOperationException("Failed to invoke DMPresLinkPPT.iGlobalExternal.GetPlaceholderToPitchlyExport", e);
            }
        }

        #endregion private members

        // Currently opened DM COI instance in the host application
        private object _myObj { get; set; }

        /// <summary>
        /// Performs a null check on the underlying COI handler to determine if DM is loaded.
        /// </summary>
        /// <returns></returns>
        public bool IsConnected()
        {
            try
            {
                // This only reflects whether the handler was created in the constructor; it is not
                // re-checked after that.
                return null != _myObj;
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
                return false;
            }
        }

        private static object GetPresLinkPptIGlobal(object presLinkPptIPublicObj)
        {
            // dynamic will have to do here; PIA for VBA not supported
            dynamic presLinkPptIPublic = presLinkPptIPublicObj;

            // A new global object is created on every call and is not cached between the two
            // presentation methods.
            return presLinkPptIPublic.NewGlobal();
        }
    }
}
