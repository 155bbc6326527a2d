''' <summary>
''' Named states for iDMState: busy saves (and on Dispose restores) both the region setting and
''' the DM events, so no DM event runs while the state is held.
''' </summary>
Public Enum DMState
    iDMStateBusy = iDMState.dmStateFlags.dmStateRegion Or iDMState.dmStateFlags.dmStateDMEvents
End Enum
