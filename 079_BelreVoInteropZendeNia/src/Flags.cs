namespace BelreVo.Interop.ZendeNia {
    
    /// <summary>
    /// Flags of ObjectAction; the control defines none beyond zero.
    /// </summary>
    public enum ActionFlags {
        
        ACTION_NO_FLAGS = 0,
    }
    
    /// <summary>
    /// The kind of data that AddObject's Data carries. The values are choices, not bits.
    /// </summary>
    public enum AddFlags {
        
        ADD_NO_FLAGS = 0,
        
        ADD_INT_DATA = 1,
        
        ADD_FLOAT_DATA = 2,
        
        ADD_DATE_DATA = 3,
        
        ADD_STRING_DATA = 4,
        
        ADD_SINGLE_DATA = 5,
        
        ADD_BYTE_DATA = 6,
        
        ADD_TIME_DATA = 7,
        
        ADD_DATETIME_DATA = 8,
        
        ADD_KML_DATA = 9,
        
        ADD_INTRADAY_DATA = 10,
    }
    
    /// <summary>
    /// Where an axis is drawn. Left is the normal side and right the alternate one.
    /// </summary>
    public enum AxisPosition {
        
        PositionLeft = 0,
        
        PositionRight = 1,
        
        PositionBoth = 2,
        
        AtBaseline = 3,
        
        PositionInvisible = 4,
    }
    
    /// <summary>
    /// Flags of SetChild and its named and unset forms; the control defines none beyond zero.
    /// </summary>
    public enum ChildFlags {
        
        CHILD_NO_FLAGS = 0,
    }
    
    /// <summary>
    /// Flags of ClearObject; the control defines none beyond zero.
    /// </summary>
    public enum ClearFlags {
        
        CLEAR_NO_FLAGS = 0,
    }
    
    /// <summary>
    /// DELETE_WITH_CHILD_FLAG also deletes the object's children.
    /// </summary>
    public enum DeleteFlags {
        
        DELETE_NO_FLAGS = 0,
        
        DELETE_WITH_CHILD_FLAG = 1,
    }
    
    /// <summary>
    /// The kind of object AddObject creates. FC_NULL is -1, so the first real kind is zero.
    /// </summary>
    public enum ObjectType {
        
        FC_NULL = -1,
        
        FC_FETCH = 0,
        
        FC_DATA = 1,
        
        FC_SERIES = 2,
        
        FC_LAYER = 3,
        
        FC_PLOT = 4,
        
        FC_SCALE = 5,
        
        FC_TEXT = 6,
        
        FC_ROOT = 7,
        
        FC_LEGEND = 8,
        
        FC_ANNOTATION = 9,
        
        FC_DATA_STYLE = 10,
        
        FC_SERIES_STYLE = 11,
        
        FC_LAYER_STYLE = 12,
        
        FC_PLOT_STYLE = 13,
        
        FC_HEADING = 14,
        
        FC_AXIS = 15,
        
        FC_AXIS_STYLE = 16,
    }
    
    /// <summary>
    /// How SetAttribute applies a value. The values run in sequence and are choices, not bits.
    /// </summary>
    public enum SetFlags {
        
        SET_NO_FLAGS = 0,
        
        SET_APP_FLAGS = 1,
        
        SET_RESET_FLAG = 2,
        
        SET_BATCH_FLAG = 3,
        
        SET_APPBATCH_FLAG = 4,
        
        SET_ROOT_FLAG = 5,
        
        SET_ROOT_BATCH_FLAG = 6,
        
        SET_RESET_ROOT_FLAG = 7,
        
        SET_PROPERTY_FLAG = 8,
        
        SET_PROP_BATCH_FLAG = 9,
        
        SET_REMOVE_PROP_FLAG = 10,
        
        SET_CLEAR_PROPERTIES_FLAG = 11,
    }
}
