Partial Class fResizeTableFirstCol
    Inherits EvtaTra.UIControls.VBCompatibleControls.CompatibleWindow

End Class
