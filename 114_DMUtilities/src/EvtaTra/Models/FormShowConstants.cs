namespace EvtaTra.Models
{
    /// <summary>
    /// Ways a form can be shown; the numbers are kept explicit.
    /// </summary>
    public enum FormShowConstants
    {
        Modeless = 0,
        Modal = 1,
        /// <summary>Modal, as the Visual Basic forms name it.</summary>
        VbModal = Modal,
        VariableOwnerModal = 2,
        NonBlockingModal = 3,
        /// <summary>Shown above the other windows; CompatibleWindow shows it plainly.</summary>
        STAY_ON_TOP = 4
    }
}
