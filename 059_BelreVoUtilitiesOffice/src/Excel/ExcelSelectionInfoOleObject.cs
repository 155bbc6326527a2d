/*
 * Wraps a selected Excel OLE object and decides whether two such selections are the same object.
 * IsSameAs first asks the base class, then AreSameOleObjects. That method tries z-order and
 * parent, then name, then ProgId, and for active graphs compares the hosted objects. Each property
 * read catches its own failure and returns a marker value, either InvalidZOrder or InvalidText.
 * TryCompare treats two equal marker values as a comparison that could not be made. Most
 * undecidable cases end in GetInvalidComparisonReturnValue, which counts them as the same object.
 */
using System;
using MSWord = Microsoft.Office.Interop.Word;
using MSExcel = Microsoft.Office.Interop.Excel;

namespace BelreVo.Utilities.Office.Excel
{
    public class ExcelSelectionInfoOleObject : ExcelSelectionInfoBase
    {
        // Invalid should not match any real value.  We don't want identifiers to compare as equal if we fail to get the data.
        // Anything odd would probably be an external graph, maybe not the same one, but we'll just assume it's the same external graph.
        private readonly MSExcel.OLEObject _oleObj;
        /// <summary>
        /// Read failures in ZOrderPosition return this value; two objects that both return it
        /// cannot be told apart by position.
        /// </summary>
        private const int InvalidZOrder = -1; // no known negative ZOrders

        private const string InvalidText = "Invalid"; 

        internal ExcelSelectionInfoOleObject(MSExcel.OLEObject selection)
        {
            _oleObj = selection;
        }

        public override OfficeSelectionType Type => OfficeSelectionType.OleObject;

        public override object SelectedObject => _oleObj;

        /// <summary>
        /// Joins the name and ProgId, for example "Chart 1 - Foo.Bar"; a failed read shows
        /// "Invalid" in its place.
        /// </summary>
        public override string Identifier => OleObjectName + " - " + ProgId;

        public override bool IsSameAs(OfficeSelectionInfoBase compareObject)
        {
            if (!base.IsSameAs(compareObject)) return false;
            return AreSameOleObjects(this, compareObject as ExcelSelectionInfoOleObject);
        }

        /// <summary>
        /// Checks run from the strongest evidence to the weakest. Position decides when it can.
        /// Otherwise a different valid name or ProgId means a different object. An unreadable
        /// ProgId, or a matching ProgId that is not an active graph, counts as the same object.
        /// </summary>
        private static bool AreSameOleObjects(ExcelSelectionInfoOleObject object1, ExcelSelectionInfoOleObject object2)
        {
            if (object1 == null) return object2 == null;

            bool areComparable = TryCompareByPosition(object1, object2, out bool areEqual);
            if (areComparable)
            {
                return areEqual;
            }

            if (TryCompare(object1.OleObjectName, object2.OleObjectName, InvalidText, out areEqual) && !areEqual)
            {
                return false;
            }

            if (!TryCompare(object1.ProgId, object2.ProgId, InvalidText, out areEqual))
            {
                return GetInvalidComparisonReturnValue("Could not get valid ProgId's.");
            }

            if (!areEqual)
            {
                return false;
            }

            if (!object1.IsActiveGraph()) return GetInvalidComparisonReturnValue("Objects not ActiveGraphs.");

            object activeGraph1 = object1.GetActiveGraph();
            object activeGraph2 = object2.GetActiveGraph();
            if (activeGraph1 == null)
            {
                // Both graphs null gives the undecidable result, which is true; only the first
                // being null means the objects differ.
                return activeGraph2 == null ? GetInvalidComparisonReturnValue("Could not get ActiveGraph object instance.") : false;
            }

            return activeGraph1.Equals(activeGraph2);
        }

        /// <summary>
        /// Returns whether position settled the answer, and puts that answer in areEqual. For
        /// example, z-orders 3 and 5 settle it as different. Z-orders 3 and 3 with an equal parent
        /// settle it as the same. Both z-orders -1 fall through to the parent alone, and only a
        /// different parent settles that case.
        /// </summary>
        private static bool TryCompareByPosition(ExcelSelectionInfoOleObject object1, ExcelSelectionInfoOleObject object2, out bool areEqual)
        {
            bool zOrderValid = TryCompare(object1.ZOrderPosition, object2.ZOrderPosition, InvalidZOrder, out areEqual);

            if (zOrderValid && !areEqual)
            {
                return true;
            }

            bool parentValid = TryCompare(object1.Parent, object2.Parent, InvalidText, out areEqual);
            // Reaching this line with zOrderValid means both z-orders were equal, so the parent
            // comparison alone decides.
            if (parentValid && zOrderValid) return true;
            if (parentValid && !areEqual) return true;

            return false;
        }

        /// <summary>
        /// The reason is not used; every undecidable comparison returns true.
        /// </summary>
        private static bool GetInvalidComparisonReturnValue(string reason)
        {
            return true;
        }

        /// <summary>
        /// Compare the two values. Returns false if the comparison is not valid.
        /// </summary>
        private static bool TryCompare<T>(T value1, T value2, T invalidValue, out bool areEqual)
        {
            // Unequal values are a valid result whatever they hold. Equal values are valid only
            // when they are not the marker value, so two "Invalid" names prove nothing.
            try
            {
                areEqual = value1.Equals(value2);
                if (!areEqual) return true;
                return !value1.Equals(invalidValue);
            }
            catch (Exception e)
            {
                // For example, a null value1 throws here. The method logs this and reports a
                // comparison that could not be made, with areEqual false.
                string message = $"Unable to compare values {value1} and {value2}";
                OfficeLogger.Error(message, e);
                areEqual = false;
                return false;
            }
        }

        /// <summary>
        /// Uses the first shape of the object's ShapeRange; a null or empty range, or any
        /// exception, gives InvalidZOrder.
        /// </summary>
        private int ZOrderPosition
        {
            get
            {
                try
                {
                    MSExcel.ShapeRange shapeRange = _oleObj.ShapeRange;
                    if (shapeRange == null || shapeRange.Count == 0) return InvalidZOrder;
                    return shapeRange.Item(1).ZOrderPosition;
                }
                catch
                {
                    return InvalidZOrder;
                }
            }
        }

        private object Parent
        {
            get
            {
                try
                {
                    return _oleObj.Parent;
                }
                catch
                {
                    return InvalidText;
                }
            }
        }

        private string ProgId
        {
            get
            {
                try
                {
                    return _oleObj.progID;
                }
                catch
                {
                    return InvalidText;
                }
            }
        }

        private string OleObjectName
        {
            get
            {
                try
                {
                    return _oleObj.Name;
                }
                catch
                {
                    return InvalidText;
                }
            }
        }

        /// <summary>
        /// Returns the object hosted by the OLE control, or null if the argument is not an
        /// OLEObject or the read fails. On failure it tries to log the ProgId and uses "*unknown*"
        /// when that read fails too.
        /// </summary>
        private static object OleSourceObject(object obj)
        {
            var oleObject = obj as MSExcel.OLEObject;
            if (oleObject == null) return null;
            try
            {
                return oleObject.Object;
            }
            catch (Exception e)
            {
                string progId = "*unknown*";
                try
                {
                    progId = oleObject.progID;
                }
                catch
                {
                    // ignored
                }
                OfficeLogger.Debug("Failed to get .Object property for OleObject of type " + progId, e);
                return null;
            }
        }

        public object GetActiveGraph()
        {
            if (!IsActiveGraph()) return null;
            return OleSourceObject(SelectedObject);
        }

        public bool IsActiveGraph()
        {
            // The prefix test ignores case. The "Invalid" marker never matches the prefix, so an
            // unreadable ProgId gives false.
            return ProgId.StartsWith("FDSCHART.FDSChartCtrl", StringComparison.InvariantCultureIgnoreCase);
        }
    }
}
