/*
 * Declares a sort-order enum with fixed numeric values and delegate types for a set of COM-style
 * events, all using the (sender, args) signature.
 */
using BelreVo.Utilities.Atlas;
using SyneTia.ApiStructs;
using Newtonsoft.Json;
using static SyneTia.ApiStructs.StructMethods;

namespace SyneTia
{
    /// <summary>
    /// Sort type enum
    /// </summary>
    public enum SortType
    {
        /// <summary>
        /// The explicit values keep each member's number stable if the order changes; 0 means no
        /// sorting, and odd/even values pair ascending with descending for the ID and name keys.
        /// </summary>
        eSORT_NO_SORTING = 0,
        eSORT_ASCENDING_BY_ID = 1,
        eSORT_DESCENDING_BY_ID = 2,
        eSORT_ASCENDING_BY_NAME = 3,
        eSORT_DESCENDING_BY_NAME = 4
    };

    #region COM_EVENTS
    /// <summary>
    /// Each delegate takes the sender plus its own argument type, so handlers for different events
    /// cannot be swapped.
    /// </summary>
    public delegate void _DLorraNexEvents_IdentifierChangedEventHandler(object sender, _DLorraNexEvents_IdentifierChangedEvent e);
    public delegate void _DLorraNexEvents_ValidateIdentEventHandler(object sender, _DLorraNexEvents_ValidateIdentEvent e);
    public delegate void _DLorraNexEvents_UseMultipleIdsChangedEventHandler(object sender, _DLorraNexEvents_UseMultipleIdsChangedEvent e);
    public delegate void _DLorraNexEvents_AddOperationStartedHandler(object sender, _DLorraNexEvents_AddOperationStartedEvent e);
    public delegate void _DLorraNexEvents_AddOperationFinishedHandler(object sender, _DLorraNexEvents_AddOperationFinishedEvent e);
    #endregion
}
