Namespace DMPPTLib
''' <summary>
''' Has no members, so instances carry no state.
''' </summary>
Public Class iPPTLibPublic



End Class
End Namespace
